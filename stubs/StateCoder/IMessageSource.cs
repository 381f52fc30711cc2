// Stand-in for the Ralnorix.StateCoder assembly, which is not available here: only the members
// that ServiceMessageSource implements.
using System;
using System.Threading;

namespace Ralnorix.StateCoder
{
    [Flags]
    public enum MessageSourceFlags
    {
        MessageSource = 1
    }

    public interface IMessageSource
    {
        object RetrieveMessage();
        bool MessageReady { get; }
        WaitHandle MessageReadySignal { get; }
        DateTime WaitExpiration { get; set; }
        MessageSourceFlags Flags { get; }
    }
}
