/*
 * Uploads one file to a network share for a caller who sets user, component, organizational unit,
 * protocol, file name and source path through the properties and then calls UploadDocument.
 * UploadDocument checks those values and calls GetConfig. GetConfig builds the DocAttach web
 * service client once through InitializeClient, then copies the server name, destination path,
 * subfolder, upload credentials and existing-file action from the reply into private fields.
 * UploadDocument builds a UNC destination from those fields and, for the "file" protocol, passes
 * everything to DocNetworkShare. DocNetworkShare logs on with the configured credentials,
 * impersonates that account while it picks a target name and copies the file, and reverts the
 * impersonation in a finally block. The fields persist between calls, so a second upload on the
 * same instance keeps the destination path built by the first.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using GarmetroDocAttachServiceProxy.GarmetroDocAttachService;
using System.Security.Principal;
using System.IO;

namespace GARMETRO.DocAth.Helper
{
    public class GarmetroDocAthHelper
    {
       
       #region GLOBALS  

        /// <summary>
        /// Logon type passed to LogonUserA in impersonateValidUser; it is the Win32 interactive
        /// logon type.
        /// </summary>
        public const int LOGON32_LOGON_INTERACTIVE = 2;
        /// <summary>
        /// Lets LogonUserA pick the system's default logon provider.
        /// </summary>
        public const int LOGON32_PROVIDER_DEFAULT = 0;
      
        /// <summary>
        /// DocNetworkShare acts only on Upload; with Download it touches no file and returns false.
        /// </summary>
        enum FileTransferType
        {

            Upload,
            Download
}

       
        #endregion

        #region PRIVATE


        #region Variables

            /// <summary>
            /// Created once per instance by InitializeClient and reused afterwards, as are the four
            /// request and response objects below.
            /// </summary>
            Docattach_latestSrvClient docAttachClient;
            GetInt_docath_get_configserviceRequest getConfigReq;
            GetInt_docath_get_configserviceResponse getConfigRes;
            GetInt_docattach_save_serviceRequest saveServiceReq;
            GetInt_docattach_save_serviceResponse saveServiceRes;

            private string _User = null;
            private string _RequestId = null;
            private string _Role = null;
            private string _ComponentId = null;
            private string _Ouid = null;
            private string _Protocol = null;
            private string _DocAttachWebServiceURL = null;
            private string _FileName = null;
            private string _SourcePath = null;
            private string _ActionIfFileExists = null;
            /// <summary>
            /// If the caller sets this before UploadDocument, it is used as is and the configured
            /// path and subfolder are ignored. Otherwise UploadDocument builds it and it stays set
            /// for later calls on this instance.
            /// </summary>
            private string _Actual_Dest_path = null;
            /// <summary>
            /// This field and the four below are filled only by GetConfig from the configuration
            /// reply, and are null before it runs.
            /// </summary>
            private string _Dest_path;
            private string _SubFolder;
            private string _ServerName;
            private string _Upload_pwd;
            private string _Upload_UserName;

           /// <summary>
           /// Set by impersonateValidUser when impersonation succeeds and reverted by
           /// undoImpersonation; it holds only the latest context.
           /// </summary>
           WindowsImpersonationContext impersonationContext;

        #endregion



        #region imports

        //Logon User
        [DllImport("advapi32.dll")]
        public static extern int LogonUserA(String lpszUserName,
        String lpszDomain,
        String lpszPassword,
        int dwLogonType,
        int dwLogonProvider,
        ref IntPtr phToken);

        //Duplicate Token
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DuplicateToken(
            IntPtr hToken,
            int impersonationLevel,
            ref IntPtr hNewToken);

        //Revert to Self
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool RevertToSelf();


        /// <summary>
        /// Releases the logon and duplicated token handles that impersonateValidUser opens.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        public static extern bool CloseHandle(IntPtr handle);


        #endregion

        #endregion

        #region PUBLIC

        #region Properties

            public string User
            {
                get
                {
                    return _User;
                }
                set { _User = value; }
            }
            
            public string RequestId
            {
                get { return _RequestId; }
                set { _RequestId = value; }
            }

            public string Role
            {
                get
                {
                    return _Role;
                }
                set { _Role = value; }
            }

            public string ComponentId
            {
                get
                {
                    return _ComponentId;
                }
                set
                {
                    _ComponentId = value;
                }
            }

            public string Ouid
            {
                get { return _Ouid; }
                set
                {
                    _Ouid = value;
                }
            }

            public string Protocol
            {
                get { return _Protocol; }
                set
                {
                    _Protocol = value;
                }
            }

            /// <summary>
            /// Read only the first time InitializeClient runs. Changing it after the client exists
            /// does not move the endpoint.
            /// </summary>
            public string DocAttachWebServiceURL
            {
                get { return _DocAttachWebServiceURL; }
                set
                {
                    _DocAttachWebServiceURL = value;
                }
            }

            public string FileName
            {
                get { return _FileName; }
                set
                {
                    _FileName = value;
                }
            }

            public string SourcePath
            {
                get { return _SourcePath; }
                set
                {
                    _SourcePath = value;
                }
            }

            /// <summary>
            /// The caller's choice for a target file that already exists. GetConfig may replace it
            /// with the configured value, and DocNetworkShare accepts only ov, ap or re.
            /// </summary>
            public string ActionIfFileExists
            {
                get { return _ActionIfFileExists; }
                set
                {
                    _ActionIfFileExists = value;
                }
            }

            public string Actual_Dest_path
            {
                get { return _Actual_Dest_path; }
                set
                {
                    _Actual_Dest_path = value;
                }
            }

            /// <summary>
            /// Setting this before UploadDocument has no effect on the path, because GetConfig
            /// overwrites the field from the configuration reply.
            /// </summary>
            public string SubFolder
            {
                get { return _SubFolder; }
                set
                {
                    _SubFolder = value;
                }
            }
        #endregion

        #region create DocAttach Service Client instance
            /// <summary>
            /// Lazily creates the service client and the reusable request and response objects. The
            /// null check on the client guards the whole block, so all of them are built together
            /// once.
            /// </summary>
            private void InitializeClient()
            {
                if (docAttachClient == null)
                {
                    docAttachClient = new Docattach_latestSrvClient();

                    //Set the client URL
                    if (!string.IsNullOrWhiteSpace(_DocAttachWebServiceURL))
                    {
                        // Applied only for a non-blank URL; otherwise the client keeps the address
                        // it was constructed with.
                        System.ServiceModel.EndpointAddress webServiceUrl = new System.ServiceModel.EndpointAddress(_DocAttachWebServiceURL);
                        docAttachClient.Endpoint.Address = webServiceUrl;
                    }
                    getConfigReq = new GetInt_docath_get_configserviceRequest();
                    getConfigRes = new GetInt_docath_get_configserviceResponse();
                    saveServiceReq = new GetInt_docattach_save_serviceRequest();
                    saveServiceRes = new GetInt_docattach_save_serviceResponse(); 
                }
            }
        #endregion

        #region DocAttach WebSerice Methods

            /// <summary>
            /// Sends the component, server type and five pass-through values, plus a service
            /// context built from the user, role, request id and organizational unit properties. It
            /// then stores the reply's settings in fields. It throws when no existing-file action
            /// can be resolved from either the reply or the caller.
            /// </summary>
            public void GetConfig(string Component, string ServerType, string Dummy1, string Dummy2, string Dummy3, string Dummy4, string Dummy5)
            {
                InitializeClient();
                getConfigReq.Int_docath_get_configservice__hseg_In = new Int_docath_get_configservice__hseg_In();
                getConfigReq.Int_docath_get_configservice__hseg_In.Ctxt_docath_component = Component;
                getConfigReq.Int_docath_get_configservice__hseg_In.Servertype = ServerType;
                getConfigReq.Int_docath_get_configservice__hseg_In.Dummyparam1_in = Dummy1;
                getConfigReq.Int_docath_get_configservice__hseg_In.Dummyparam2_in = Dummy2;
                getConfigReq.Int_docath_get_configservice__hseg_In.Dummyparam3_in = Dummy3;
                getConfigReq.Int_docath_get_configservice__hseg_In.Dummyparam4_in = Dummy4;
                getConfigReq.Int_docath_get_configservice__hseg_In.Dummyparam5_in = Dummy5;
                getConfigReq.ServiceContext = new ServiceContext();
                getConfigReq.ServiceContext.OrginizationalUnit = _Ouid;
                getConfigReq.ServiceContext.RequestID = RequestId;
                getConfigReq.ServiceContext.Role = Role;
                getConfigReq.ServiceContext.User = _User;

                getConfigRes = docAttachClient.GetInt_docath_get_configservice(getConfigReq);
                // If Overwrite option is present in Config then get the value from config, if not present use parameter specified if any
                if ((!String.IsNullOrWhiteSpace(getConfigRes.Int_docath_get_configservice__hseg_Out.Actioniffileexist) && getConfigRes.Int_docath_get_configservice__hseg_Out.Actioniffileexist.Trim().ToUpper() != "US") || String.IsNullOrEmpty(_ActionIfFileExists))
                {
                    // Taken when the configured value is non-blank and not "US" (case and
                    // surrounding spaces ignored), or when the caller gave none. Example: config
                    // "ap" with caller "ov" gives "ap". Config " us " with caller "ov" keeps "ov".
                    // Config null with caller null gives null, and the check below throws. Config
                    // "US" with caller null gives "US", which passes here but is rejected later by
                    // ValidateUserInput.
                    _ActionIfFileExists = getConfigRes.Int_docath_get_configservice__hseg_Out.Actioniffileexist;
                }
                if (String.IsNullOrEmpty(_ActionIfFileExists))
                {
                    throw new Exception("Overwrite Option is not specified");
                }
                // These assignments overwrite any earlier values unconditionally, including a
                // subfolder the caller set.
                _Dest_path = getConfigRes.Int_docath_get_configservice__hseg_Out.Def_dest_pat;
                _ServerName = getConfigRes.Int_docath_get_configservice__hseg_Out.Servername;
                _SubFolder = getConfigRes.Int_docath_get_configservice__hseg_Out.Subfolder;
                _Upload_pwd = getConfigRes.Int_docath_get_configservice__hseg_Out.Upload_pwd;
                _Upload_UserName = getConfigRes.Int_docath_get_configservice__hseg_Out.Upload_username;
            }
        #endregion
        /// <summary>
        /// Returns true only after the file protocol copy succeeds. An "ftp" protocol throws. Any
        /// other protocol fails validation and returns false without an exception, but only after
        /// the configuration service has already been called. Each missing required property throws
        /// before any network call.
        /// </summary>
        public bool UploadDocument()
        {
            bool IsUpload = false;
            if (string.IsNullOrEmpty(_User))
            {
                throw new Exception("User name is not specified");
            }
            if (string.IsNullOrEmpty(_ComponentId))
            {
                throw new Exception("Component Name is not specified");
            }
            if (string.IsNullOrEmpty(_Ouid))
            {
                throw new Exception("OU Id is not specified");
            }
            if (string.IsNullOrEmpty(_Protocol))
            {
                throw new Exception("Protocol is not specified");
            }
            if (string.IsNullOrEmpty(_FileName))
            {
                throw new Exception("File Name is not specified");
            }
            if (string.IsNullOrEmpty(_SourcePath))
            {
                throw new Exception("Source Path is not specified");
            }
            try
            {
                // The server type is fixed to "http" and the five pass-through values are empty.
                GetConfig(_ComponentId.Trim(), "http", String.Empty, string.Empty, string.Empty, string.Empty, string.Empty);
                if (string.IsNullOrEmpty(_ServerName))
                {
                    throw new Exception("Server Name is not specified");
                }
                
                //Set the destination path from the parameter specified or from Config
                if (string.IsNullOrWhiteSpace(_Actual_Dest_path))
                {
                    // Strips one leading separator so that Path.Combine does not treat the path as
                    // rooted and drop the server part. Example: server "fs01" with path "\docs"
                    // becomes "docs", which combines to "\\fs01\docs". Only the first character is
                    // removed.
                    if (_Dest_path.Length > 0)
                    {
                        if (_Dest_path.IndexOf('\\') == 0 || _Dest_path.IndexOf('/') == 0)
                        {
                            _Dest_path = _Dest_path.Substring(1, _Dest_path.Length - 1);
                        }
                    }
                    _Actual_Dest_path = Path.Combine("\\\\" + _ServerName, _Dest_path);

                    // The subfolder is appended the same way. Example: "/scans" becomes "scans",
                    // giving "\\fs01\docs\scans".
                    if (_SubFolder.Length > 0)
                    {
                        if (_SubFolder.IndexOf('\\') == 0 || _SubFolder.IndexOf('/') == 0)
                        {
                            _SubFolder = _SubFolder.Substring(1, _SubFolder.Length - 1);
                        }
                        Actual_Dest_path = Path.Combine(Actual_Dest_path, _SubFolder);
                    }
                }

                _ActionIfFileExists = string.IsNullOrEmpty(_ActionIfFileExists) ? "ov" : _ActionIfFileExists;

                // ValidateUserInput returns "S" on success and a message otherwise. A message
                // makes this method skip the transfer and return false.
                string validation = ValidateUserInput(Protocol, "Protocol");
                if (validation == "S")
                {
                    if (Protocol.Equals("ftp", StringComparison.OrdinalIgnoreCase))
                    {
                        throw new Exception("FTP sharing will be implemented later.");
                    }
                    else if (Protocol.Equals("file", StringComparison.OrdinalIgnoreCase))
                    {
                        // The credentials come from the configuration reply, and the destination
                        // file name is the same as the source file name.
                        if (!DocNetworkShare(_Upload_UserName, _Upload_pwd, _SourcePath,_FileName, _Actual_Dest_path, _FileName, _ActionIfFileExists, FileTransferType.Upload))
                        {
                            throw new Exception("Upload document failed.");
                        }
                        else
                        {
                            IsUpload = true;
                        }
                    }
                }
            }
            catch 
            {
                throw;
            }
            return IsUpload;
        }

        #region Validate method

        /// <summary>
        /// Returns "S" when inputString is allowed for inputType, otherwise an explanatory message.
        /// It returns an empty string for an inputType it does not recognise. Protocol matching
        /// ignores case, so "FILE" is accepted.
        /// </summary>
        private string ValidateUserInput(string inputString, string inputType)
        {
            string output = "";
            try
            {
                if (inputType.Equals("Protocol", StringComparison.InvariantCultureIgnoreCase))
                {
                    if (inputString.Equals("ftp", StringComparison.OrdinalIgnoreCase) || inputString.Equals("file", StringComparison.OrdinalIgnoreCase))
                    {
                        output = "S";
                    }
                    else
                    {
                        return "Please specify the proper value of Protocol. It Should be FTP/File.";
                    }
                }

                if (inputType.Equals("OverwriteOptions", StringComparison.InvariantCultureIgnoreCase))
                {
                    if (inputString.Equals("ov", StringComparison.OrdinalIgnoreCase) || inputString.Equals("ap", StringComparison.OrdinalIgnoreCase) || inputString.Equals("re", StringComparison.OrdinalIgnoreCase))
                    {
                        output = "S";
                    }
                    else
                    {
                        output = "Please specify the proper value of OverwriteOptions. It Should be ov/ap/re.";
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return output;
        }

        #endregion

        /// <summary>
        /// Copies SrcPath\SrcFileName into DestPath under the given account, choosing the target
        /// name from OverwriteOptions. It returns true only after a completed copy. A destination
        /// that is not a UNC path is only checked for validity and yields false.
        /// </summary>
        private bool DocNetworkShare(String UserName, String Password, String SrcPath, String SrcFileName, String DestPath, String DestFileName, String OverwriteOptions, FileTransferType TransferType)
        {
            bool result = false;
            bool iscreatesub = false;//to create sub folder if not available in the destination path.
            try
            {
                // Empty credentials become null. An empty user name then makes the logon fail
                // rather than try an empty account.
                UserName = (String.IsNullOrEmpty(UserName) ? null : UserName);
                Password = (String.IsNullOrEmpty(Password) ? null : Password);

                // From here on SrcPath holds the full source file path, not just the folder.
                SrcPath = Path.Combine(SrcPath, SrcFileName);

                //If UPLOAD
                if (TransferType == FileTransferType.Upload)
                {
                    //Source path should not be a network shared path                    
                    if (!IsFilePathValid(SrcPath))
                    {
                        throw new Exception("Invalid Source FilePath.");
                    }

                    // Only a destination that starts with "\\" is copied. The else branch below
                    // validates a local path but copies nothing.
                    if (DestPath.StartsWith(@"\\"))
                    {
                        String validation = "";

                        // A name without a domain part is passed with no domain; an empty one stays null
                        // and the logon refuses it.
                        int domainEnd = UserName == null ? -1 : UserName.IndexOf(@"\");
                        // "corp\svc" splits into domain "corp" and user "svc". "svc" gives
                        // domainEnd -1, so the domain is null and Substring(0) keeps "svc".
                        if (impersonateValidUser(domainEnd < 0 ? null : UserName.Substring(0, domainEnd), UserName?.Substring(domainEnd + 1), Password))
                        {
                            try
                            {
                                // Existence checks and the copy run under the impersonated
                                // account, so that account's rights decide what is visible.
                                if (File.Exists(SrcPath))
                                {
                                    string TemppathWithFile = "";

                                    // "re" refuses the upload when a file with the source name is
                                    // already in the destination folder.
                                    if (OverwriteOptions.Equals("re", StringComparison.OrdinalIgnoreCase))
                                    {
                                        if (File.Exists(Path.Combine(DestPath, SrcFileName)))
                                        {
                                            throw new Exception("File is already exists in the Destination folder.");
                                        }
                                    }

                                    if (!String.IsNullOrEmpty(DestFileName))
                                    {
                                        TemppathWithFile = Path.Combine(DestPath, DestFileName);
                                        // "ap" keeps an existing file by giving the new copy a
                                        // timestamped name, e.g. "report.pdf" becomes
                                        // "report_<yyyyMMddHHmmssfff>.pdf". It uses the plain name
                                        // when no file is there.
                                        if (OverwriteOptions.Equals("ap", StringComparison.OrdinalIgnoreCase))
                                        {
                                            if (File.Exists(TemppathWithFile))
                                            {
                                                DestPath = Path.Combine(DestPath, AppendTimeStamp(DestFileName));
                                            }
                                            else
                                            {
                                                DestPath = Path.Combine(DestPath, DestFileName);
                                            }
                                        }
                                        else
                                        {
                                            // "ov", "re" and any unrecognised option use the plain
                                            // name. File.Copy below overwrites an existing file.
                                            DestPath = Path.Combine(DestPath, DestFileName);
                                        }
                                    }
                                    else
                                    {
                                        // Same choices keyed on the source file name, for callers
                                        // that pass no destination name.
                                        TemppathWithFile = Path.Combine(DestPath, SrcFileName);
                                        // If file is already exists then append timestamp
                                        if (OverwriteOptions.Equals("ap", StringComparison.OrdinalIgnoreCase))
                                        {
                                            if (File.Exists(TemppathWithFile))
                                            {
                                                DestPath = Path.Combine(DestPath, AppendTimeStamp(SrcFileName));
                                            }
                                            else
                                            {
                                                DestPath = Path.Combine(DestPath, DestFileName);
                                            }
                                        }
                                        else
                                        {
                                            DestPath = Path.Combine(DestPath, SrcFileName);
                                        }
                                    }

                                    // The option is validated only after the target is chosen. An
                                    // unknown value, such as "US" taken from configuration, throws
                                    // its message here and nothing is copied.
                                    validation = ValidateUserInput(OverwriteOptions, "OverwriteOptions");
                                    if (validation == "S")
                                    {
                                        string destDir = Path.GetDirectoryName(DestPath);
                                        // iscreatesub is false in this method, so the destination
                                        // directory must already exist or File.Copy throws.
                                        if (iscreatesub && !Directory.Exists(destDir))
                                        {
                                            Directory.CreateDirectory(destDir);
                                        }
                                        // The overwrite flag is true, so "ov" replaces the
                                        // existing file. The read-only flag is then cleared so
                                        // that a later overwrite of this file is not refused.
                                        File.Copy(SrcPath, DestPath, true);
                                        FileInfo info = new FileInfo(DestPath);
                                        if (info.IsReadOnly)
                                            info.IsReadOnly = false;
                                        result = true;

                                    }
                                    else
                                    {
                                        throw new Exception(validation);
                                    }
                                }
                                else
                                {
                                    throw new Exception("Source File does not exist!");
                                }
                            }
                            catch (Exception ex)
                            {
                                throw ex;
                            }
                            finally
                            {
                                //revert the impersonation.
                                undoImpersonation();
                            }
                        }

                        else
                        {
                            // Reached when logon, token duplication or impersonation fails for the
                            // configured account.
                            throw new Exception("User has no rights to perform the operation.");
                        }
                    }
                    else
                    {
                        if (!IsFilePathValid(DestPath))
                        {
                            throw new Exception("Invalid Destination FilePath!");
                        }
                    }
                }
            }

            catch (IOException)
            {
                throw;
            }
            catch (Exception)
            {
                throw;
            }

            return result;
        }

        /// <summary>
        /// Returns the "\\server\share" part of a UNC path and reports whether more than a share
        /// and one further segment follow. Example: "\\fs01\docs\a\b" splits on '\' into "", "",
        /// "fs01", "docs", "a", "b". Six parts set the flag true, and segments 2 and 3 give
        /// "\\fs01\docs". A path with fewer than four parts throws IndexOutOfRangeException.
        /// </summary>
        private String GetNWRootFolder(String strNWPath, ref bool isContainsSubFolder)
        {
            String root = @"\\";
            String[] arrNWPath = strNWPath.Split('\\');

            if (arrNWPath.Length > 5) isContainsSubFolder = true; else isContainsSubFolder = false;

            for (int i = 2; i <= 3; i++)
            {
                root += arrNWPath[i] + "\\";
            }

            return root.TrimEnd('\\');
        }

        /// <summary>
        /// Requires a non-blank path with a root and a file name, and no invalid path or file name
        /// characters. Examples: "C:\in\a.txt" passes, "a.txt" fails for lack of a root, and
        /// "C:\in\" fails for lack of a file name.
        /// </summary>
        private bool IsFilePathValid(string a_path)
        {
            if (a_path.Trim() == String.Empty)
            {
                return false;
            }

            string dirName, fileName;
            try
            {
                dirName = Path.GetPathRoot(a_path);
                fileName = Path.GetFileName(a_path);
            }
            catch (ArgumentException)
            {
                return false;
            }

            if (dirName.Trim() == String.Empty)
            {
                return false;
            }

            if (fileName.Trim() == String.Empty)
            {
                return false;
            }

            if (dirName.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
            {
                return false;
            }

            if (fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Inserts the local time, to the millisecond, between the base name and the extension. Two
        /// calls in the same millisecond produce the same name.
        /// </summary>
        private string AppendTimeStamp(string fileName)
        {
            return
                Path.GetFileNameWithoutExtension(fileName)
                + "_"
                + DateTime.Now.ToString("yyyyMMddHHmmssfff")
                + Path.GetExtension(fileName)
                ;
        }


        // Domain == Name of the Domain to login to. (use Environment.UserDomainName for current).
        // user == name of the user to log-on with the Domain. (use Environment.UserName for current).
        // password == password for the above user.
       private bool impersonateValidUser(string domain, string userName, string password)
        {
            // Reverts to the process identity first, so the logon is not made under an earlier
            // impersonation. It returns true only when logon, token duplication and Impersonate
            // all succeed, and it closes both handles on that path. On any failure it closes
            // whichever handles were opened and returns false.
            WindowsIdentity tempWindowsIdentity;
            IntPtr token = IntPtr.Zero;
            IntPtr tokenDuplicate = IntPtr.Zero;

            if (RevertToSelf())
            {
                if (LogonUserA(userName, domain, password, LOGON32_LOGON_INTERACTIVE,
                    LOGON32_PROVIDER_DEFAULT, ref token) != 0)
                {

                    if (DuplicateToken(token, 2, ref tokenDuplicate) != 0)
                    {
                        tempWindowsIdentity = new WindowsIdentity(tokenDuplicate);
                        impersonationContext = tempWindowsIdentity.Impersonate();
                        if (impersonationContext != null)
                        {

                            CloseHandle(token);
                            CloseHandle(tokenDuplicate);
                            return true;
                        }
                    }
                }
            }
            if (token != IntPtr.Zero)
                CloseHandle(token);
            if (tokenDuplicate != IntPtr.Zero)
                CloseHandle(tokenDuplicate);
            return false;
        }

       /// <summary>
       /// Returns the thread to the identity it had before the last successful impersonation.
       /// DocNetworkShare calls it only from the finally block after impersonateValidUser returned
       /// true. With no earlier success, impersonationContext is null and the call throws.
       /// </summary>
       private void undoImpersonation()
       {
           impersonationContext.Undo();
       }
        #endregion

    }
}
