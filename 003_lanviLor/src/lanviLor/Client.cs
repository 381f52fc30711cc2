using System;
using ADODB;
using Ralnorix.ServiceToolkit;

namespace lanviLor
{
    /// <summary>
    /// Remoted client object; each connection calls OnConnect with the Service and later
    /// OnDisconnect, keeping the service's client count balanced.
    /// </summary>
    public class Client : MarshalByRefObject, IdwServiceClient
    {
        private const int LOGON32_LOGON_BATCH = 4;
        private const int LOGON32_LOGON_NETWORK = 3;
        Service m_Service;

        // Use this method to get external access to the results of
        // the query. Note the calculation has already been done in the 
        // service, but you can easily return more information through 
        // this method or any other.
        public string[] GetDatabaseInfo()
        {
            Recordset objRS;
            string[] strRtn;
            int i = 0;
            //Make a copy of the recordset before we return it from the service.
            objRS = m_Service.GetRecordSet().Clone(LockTypeEnum.adLockReadOnly);

            // The array is sized from the clone's RecordCount and filled in cursor order. An empty
            // recordset yields an empty array because the loop never runs.
            strRtn = new string[objRS.RecordCount];

            while (objRS.EOF == false)
            {
                // Each entry joins the three fields with single spaces, e.g. "Beverages Chai
                // 1234.5".
                strRtn[i] = objRS.Collect["CategoryName"].ToString() + " " +
                objRS.Collect["ProductName"].ToString() + " " +
                objRS.Collect["ProductSales"].ToString();
                i = i + 1;
                objRS.MoveNext();
            }
            objRS.Close();
            return strRtn;
        }


        #region P_INVOKE

        [System.Runtime.InteropServices.DllImport("advapi32.dll")]
        private static extern int LogonUser(System.String lpszUsername,
System.String lpszDomain,
System.String lpszPassword,
int dwLogonType,
int dwLogonProvider,
ref IntPtr phToken);

        [System.Runtime.InteropServices.DllImport("kernel32.dll")]
        private static extern bool CloseHandle(IntPtr hObject);

        #endregion

        public string GetFileData(string user, string domain, string password)
        {
            string strRtn = null;
            string pw;
            IntPtr token = IntPtr.Zero;

            // First use LogonUser to get the correct token, 
            // then impersonate before working with protected resources.
            // Finally undo the impersonation.

            // IMPORTANT : This code will only work using Logon_Network.
            // I tried all other logon types and they return  
            //   1314 ERROR_PRIVILEGE_NOT_HELD, even as a service. 

            int retVal = LogonUser(user,
           domain,
           password,
           LOGON32_LOGON_NETWORK,
           // Note this is the network logon token, which is exactly what we want.
           // Not to be confused with the Interactive logon.
            0, ref token);


            // LogonUser returns zero on failure. The caller then gets this message as the result
            // string instead of file contents.
            if (retVal == 0)
            {
                return "Impersonation failed";
            }
            else
            {
                System.Security.Principal.WindowsImpersonationContext ctx;
                // If retVal is nonzero, we are ready to Impersonate successfully.
                ctx = System.Security.Principal.WindowsIdentity.Impersonate(token);
                // We're impersonating! Can access protected resources.

                // Only after we're done impersonating, should we 
                // cleanup everything.

                try
                {

                    // The file is opened while impersonating, so access is checked against the
                    // logged-on user's token, not the service account.
                    using (System.IO.StreamReader objRW = new
                     System.IO.StreamReader(Service.TESTDRIVE + @"\stest.txt"))
                    {
                        do
                        {
                            pw = objRW.ReadLine();
                            // Lines are concatenated with no separator. An empty file leaves strRtn
                            // null.
                            if (pw != null) strRtn += pw;
                        }
                        while (pw != null);
                    }

                }
                finally
                {
                    // Undo runs in finally so the thread returns to the service identity even if
                    // opening or reading the file throws; the logon token is closed after it.
                    ctx.Undo();
                    CloseHandle(token);
                }
                return strRtn;
            }

        }

        public void ExecuteBackground()
        {
        }

        public void OnConnect(object ServiceObject)
        {
            //Get a service reference in case we need it
            m_Service = (Service)ServiceObject;
            // Pairs with RemoveClient in OnDisconnect; OnConnect must run first or m_Service is
            // null there.
            m_Service.AddClient();
        }

        public void OnDisconnect(object ServiceObject)
        {
            m_Service.RemoveClient();
        }

        public void OnStop(object ServiceObject)
        {
        }

    }
}
