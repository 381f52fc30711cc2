using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Diagnostics;
using Ralnorix.ServiceToolkit;
using System.Reflection;

namespace lanviLor
{
    /// <summary>
    /// Class to handle the service component of the FileWatch
    /// </summary>
    public class Service : IlanviLorice, IlanviLorice2
    {
        //Private variables
        private clsFileWatch m_FileWatch;

        #region IlanviLorice Members

        /// <summary>
        /// Method to handle continue event
        /// </summary>
        /// <param name="ControlObject">Service Control</param>
        int IlanviLorice.OnContinue(IdwServiceCtl ControlObject)
        {
            return 0;
        }

        bool IlanviLorice.OnDeviceEvent(IdwServiceCtl ControlObject, int EventType, int EventData)
        {
            return false;
        }

        bool IlanviLorice.OnHardwareProfileChange(IdwServiceCtl ControlObject, int ChangeType, int ChangeData)
        {
            return false;
        }

        void IlanviLorice.OnParamChange(IdwServiceCtl ControlObject)
        {
        }

        /// <summary>
        /// Method to handle pause event
        /// </summary>
        /// <param name="ControlObject">Service Control</param>
        int IlanviLorice.OnPause(IdwServiceCtl ControlObject)
        {
            return 0;
        }

        bool IlanviLorice.OnPowerRequest(IdwServiceCtl ControlObject, int APMMessage, int Flags)
        {
            return false;
        }

        /// <summary>
        /// Method to handle shutdown event
        /// </summary>
        /// <param name="ControlObject">Service Control</param>
        int IlanviLorice.OnShutdown(IdwServiceCtl ControlObject, ref bool StopPending)
        {
            // Shutdown stops watching the same way OnStop does. This relies on OnStart having
            // created m_FileWatch.
            m_FileWatch.EnableFileWatch = false;
            return 0;
        }

        /// <summary>
        /// Method to handle start event
        /// </summary>
        /// <param name="ControlObject">Service Control</param>
        int IlanviLorice.OnStart(IdwServiceCtl ControlObject)
        {
            //The service is ready to go when we get this event
            //So lets disable the time out, and start a new instance of the filewatch
            ControlObject.TimeOut = 0;

            // Each start builds a new watcher, so settings from an earlier run do not carry over.
            m_FileWatch = new clsFileWatch();
            #region Initialize FileWatch properties
            // The filter and notify flags are set before the path, so they are already in place
            // when watching is enabled below.
            m_FileWatch.FileFilter = "*.*";
            //Initializing the notify filter to anything we could reasonably want to track
            m_FileWatch.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName
                    | NotifyFilters.LastWrite | NotifyFilters.CreationTime;
            #endregion
            #region Parse the StartupParameters
            // Set to true in the catch block to skip enabling the watcher below.
            Boolean pathIsInvalid = false;
            try
            {
                if (!String.IsNullOrEmpty(ControlObject.StartupParameters))
                {
                    // The override is reported before the path is applied, so it is logged even if
                    // the path then proves invalid.
                    m_FileWatch.PostMessageQueue("FileWatch Service path override", "A StartupParameters string is specified, will override temp path and monitor: " + ControlObject.StartupParameters);
                    // The setter throws ArgumentException for a directory that does not exist.
                    // That is caught below, and the service keeps running without watching.
                    m_FileWatch.FilePath = ControlObject.StartupParameters;
                }
                else
                {
                    m_FileWatch.FilePath = Path.GetTempPath();
                }

            }
            catch (ArgumentException ex)
            {
                // There is no queue yet, so this goes through the temporary-queue path of
                // PostMessageQueue.
                m_FileWatch.PostMessageQueue("FileWatch Service Error occurred", "File watching will not be enabled. Exception is: " + ex.ToString());
                pathIsInvalid = true;
            }
            #endregion
            // The queue is created and watching begins only when a valid path was set.
            if (!pathIsInvalid)
                m_FileWatch.EnableFileWatch = true;

            return 0;
        }

        /// <summary>
        /// Method to handle stop event
        /// </summary>
        /// <param name="ControlObject">Service Control</param>
        int IlanviLorice.OnStop(IdwServiceCtl ControlObject)
        {
            //Disable the FileWatch in response to the service stop request
            m_FileWatch.EnableFileWatch = false;
            return 0;
        }

        void IlanviLorice.OnTimer(IdwServiceCtl ControlObject)
        {
        }

        void IlanviLorice.OnUserControlCode(IdwServiceCtl ControlObject, short ControlCode)
        {
            //We don't support control codes to the service, ignore them
        }

        void IlanviLorice.WaitComplete(IdwServiceCtl ControlObject, int ThreadID, int CompletionType, int ObjectIndex)
        {
            
        }

        #endregion

        #region IlanviLorice2 Members

        void IlanviLorice2.OnLogout(IdwServiceCtl ControlObject)
        {
        }

        #endregion
    }

    /// <summary>
    /// Class to handle the Service Configuration component of the FileWatch
    /// </summary>
    public class ServiceConfiguration : IlanviLorConfig
    {
        #region IlanviLorConfig Members

        bool IlanviLorConfig.AutoStart()
        {
            // The service is installed for manual start.
            return false;
        }

        ServiceControls IlanviLorConfig.ControlsAccepted()
        {
            // Only stop and shutdown requests reach the service, which matches the empty OnPause
            // and OnContinue.
            return ServiceControls.svcStop | ServiceControls.svcShutdown;
        }

        void IlanviLorConfig.DefaultTimes(ref int DefaultStartTime, ref int DefaultStopTime, ref int DefaultPauseTime, ref int DefaultContinueTime)
        {
            //Default times not used
        }

        string IlanviLorConfig.GetDescription()
        {
            // The string holds two parts separated by a null character.
            string m_sString = "Contoso File Watcher .NET Service Example\0This service watches for changes to files in a directory and sends change notifications to Microsoft's Message Queue.";
            return m_sString;
        }

        /// <summary>
        /// Method to handle version requests from the installer
        /// </summary>
        /// <param name="MajorVersion">Major version number being returned</param>
        /// <param name="MinorVersion">Minor version number being returned</param>
        void IlanviLorConfig.GetVersion(ref int MajorVersion, ref int MinorVersion)
        {
            MajorVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart;
            MinorVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart;
        }

        bool IlanviLorConfig.IgnoreStartupErrors()
        {
            return false;
        }

        bool IlanviLorConfig.InteractWithDesktop()
        {
            return false;
        }

        string IlanviLorConfig.ServiceAccount()
        {
            return null;
        }

        string IlanviLorConfig.ServiceAccountPassword()
        {
            return null;
        }

        string IlanviLorConfig.ServiceDependencies()
        {
            return null;
        }

        #endregion
    }
}
