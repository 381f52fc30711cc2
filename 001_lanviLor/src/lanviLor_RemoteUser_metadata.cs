using System;

namespace lanviLor
{
    /// <summary>
    /// Client derives from MarshalByRefObject, so remote callers get a proxy and every call runs
    /// where the object lives; Serializable has no effect on that by-reference path.
    /// </summary>
    [Serializable()]
    [System.Runtime.InteropServices.ComVisible(true), System.Runtime.Remoting.Metadata.SoapType(XmlNamespace = "http://schemas.microsoft.com/clr/nsassem/lanviLor/lanviLor%2C%20Version%3D2.0.3540.39072%2C%20Culture%3Dneutral%2C%20PublicKeyToken%3Dnull", XmlTypeNamespace = "http://schemas.microsoft.com/clr/nsassem/lanviLor/lanviLor%2C%20Version%3D2.0.3540.39072%2C%20Culture%3Dneutral%2C%20PublicKeyToken%3Dnull")]
    public class Client : System.MarshalByRefObject, Ralnorix.ServiceToolkit.IdwServiceClient
    {

        /// <summary>
        /// The SoapAction string is what the SOAP formatter matches to pick this method, so it must
        /// match the server's type exactly, and renaming the method alone breaks remote calls.
        /// </summary>
        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/lanviLor.Client/lanviLor#GetDatabaseInfo")]
        public string[] GetDatabaseInfo()
        {
            // A remote caller receives null here, so callers must treat a missing array as
            // possible.
            return null;
        }

        /// <summary>
        /// The credentials travel as plain string arguments in the SOAP message across the remoting
        /// channel.
        /// </summary>
        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/lanviLor.Client/lanviLor#GetFileData")]
        public string GetFileData(string user, string domain, string password)
        {
            return null;
        }

        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/lanviLor.Client/lanviLor#ExecuteBackground")]
        public virtual void ExecuteBackground()
        {
        }

        /// <summary>
        /// These hooks are virtual so a subclass can override them, while calls made through
        /// IdwServiceClient still reach the override.
        /// </summary>
        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/lanviLor.Client/lanviLor#OnConnect")]
        public virtual void OnConnect(object ServiceObject)
        {
        }

        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/lanviLor.Client/lanviLor#OnDisconnect")]
        public virtual void OnDisconnect(object ServiceObject)
        {
        }

        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/lanviLor.Client/lanviLor#OnStop")]
        public virtual void OnStop(object ServiceObject)
        {
        }
    }
}

namespace Ralnorix.ServiceToolkit
{
    /// <summary>
    /// The namespace carries the interface assembly's name, version and public key token, so
    /// changing any of them breaks matching with the service.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true), System.Runtime.Remoting.Metadata.SoapType(XmlNamespace = "http://schemas.microsoft.com/clr/nsassem/Ralnorix.ServiceToolkit/Ralnorix.ServiceToolkit.Interfaces20%2C%20Version%3D2.0.0.2%2C%20Culture%3Dneutral%2C%20PublicKeyToken%3Dc8956dcc7a600871", XmlTypeNamespace = "http://schemas.microsoft.com/clr/nsassem/Ralnorix.ServiceToolkit/Ralnorix.ServiceToolkit.Interfaces20%2C%20Version%3D2.0.0.2%2C%20Culture%3Dneutral%2C%20PublicKeyToken%3Dc8956dcc7a600871")]
    public interface IdwServiceClient
    {
        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/Ralnorix.ServiceToolkit.IdwServiceClient/Ralnorix.ServiceToolkit.Interfaces20#OnConnect")]
        void OnConnect(object ServiceObject);

        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/Ralnorix.ServiceToolkit.IdwServiceClient/Ralnorix.ServiceToolkit.Interfaces20#OnDisconnect")]
        void OnDisconnect(object ServiceObject);

        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/Ralnorix.ServiceToolkit.IdwServiceClient/Ralnorix.ServiceToolkit.Interfaces20#OnStop")]
        void OnStop(object ServiceObject);

        [System.Runtime.Remoting.Metadata.SoapMethod(SoapAction = "http://schemas.microsoft.com/clr/nsassem/Ralnorix.ServiceToolkit.IdwServiceClient/Ralnorix.ServiceToolkit.Interfaces20#ExecuteBackground")]
        void ExecuteBackground();
    }
}
