using System;
using System.Runtime.InteropServices;
using System.Reflection;
using System.IO;
using System.Collections.Generic;

namespace renvaBex
{
    /// <summary>
    /// To use this class an instance must be created with a valid lecenceKey.
    /// </summary>
    public class ProductLicense
    {
        #region Variables

        private string _url = "https://licensing.example/tms";
        private string _authkey = "YOUR_AUTH_KEY";
        private string _licfile = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().GetName().CodeBase) + ".lic";
        /// <summary>
        /// These defaults apply to the one- and two-argument constructors. _licfile and _ProgID are
        /// replaced in constructClass.
        /// </summary>
        private string _appversion = Assembly.GetEntryAssembly().GetName().Version.ToString();
        private string _ProgID = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().GetName().CodeBase);
        private int _expireYear = 0;
        private int _expireMonth = 0;
        private int _expireDay = 0;

        private string status = "Closed";
        private string options;
        private string source;
        private String lastmsg = String.Empty;
        private String lastresult = String.Empty;
        private String _licenceKey = String.Empty;
        private bool allowed = false;

        #endregion

        #region File Path properties

        public string Licfile
        {
            get { return _licfile; }
        }
        public string Appversion
        {
            get { return _appversion; }
        }
        public string ProgID
        {
            get
            {
                try {
                    return _ProgID;
                }
                catch {
                    return System.IO.Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().GetName().CodeBase);
                }
            }
        }

        #endregion

        #region Properties

        public int ExpireYear
        {
            get { return _expireYear; }
        }
        public int ExpireMonth
        {
            get { return _expireMonth; }
        }
        public int ExpireDay
        {
            get { return _expireDay; }
        }
        public string Options
        {
            get { return options; }
        }
        public string Source
        {
            get { return source; }
        }
        public int Expiredays
        {
            get
            {
                // A zero in any of the three parts means there is no expiry date.
                if ((_expireDay != 0) && (_expireMonth != 0) && (_expireYear != 0))
                {
                    // Whole days to 23:59:59 on the expiry day, truncated toward zero. At 10:00
                    // the day before expiry the span is 1 day 13:59:59, giving 1. At 10:00 the day
                    // after, the span is about -10 hours, which still gives 0.
                    TimeSpan diffResult = new DateTime(_expireYear, _expireMonth, _expireDay, 23, 59, 59) - DateTime.Now;
                    return diffResult.Days;
                }
                else 
                {
                    if (allowed) return 999;
                    else return -1;
                }
            } 
        }
        public string Expires
        {
            get
            {
                if ((_expireDay != 0) && (_expireMonth != 0) && (_expireYear != 0))
                {
                    return String.Format("{0}/{1}/{2}", _expireDay, _expireMonth, _expireYear);
                }
                else
                {
                    if (allowed) return "Never";
                    else return "Expired";
                }
            }
        }
        public string Status
        {
            get { return status; }
        }
        public string Lastmsg
        {
            get { return lastmsg; }
        }
        public string Lastresult
        {
            get { return lastresult; }
        }
        public string LicenceKey
        {
            get { return _licenceKey; }
        }
        public bool Allowed
        {
            get { return allowed; }
        }
        /// <summary>
        /// The name the licence is registered to: this machine's user name, which the user quotes
        /// when asking for a licence.
        /// </summary>
        public string RegisteredUser
        {
            get { return Environment.UserName; }
        }
        /// <summary>
        /// The licence's state in words, for the top of the registration window.
        /// </summary>
        public string LicenceInfoText
        {
            get { return String.Format("Licence status: {0} (source: {1}), expires: {2}", status, source, Expires); }
        }
        /// <summary>
        /// A licence is held that Uninstall can give back.
        /// </summary>
        public bool UninstallAvailable
        {
            get { return allowed && _licenceKey != String.Empty; }
        }
        /// <summary>
        /// The registration window is needed while the licence does not allow use.
        /// </summary>
        public bool ShowRegForm
        {
            get { return !allowed; }
        }

        #endregion

        /// <summary>
        /// ProductLicense constructor where licenceKey is the required argument.
        /// </summary>
        public ProductLicense(string licenceKey)
        {
            constructClass(licenceKey, _ProgID, _appversion);
        }

        /// <summary>
        /// ProductLicense constructor where licenceKey and progid are required arguments. 
        /// progid should be specified if you use a name other than the executable name. 
        /// This is generally used when licensing a dll.
        /// </summary>
        public ProductLicense(string licenceKey, string progid)
        {
            constructClass(licenceKey, progid, _appversion);
        }

        /// <summary>
        /// ProductLicense constructor where licenceKey, progid and version are required arguments.
        /// progid should be specified if you use a name other than the executable name. 
        /// This is generally used when licensing a dll.
        /// version can be specified if you wish to use a different version for licensing than the 
        /// entry assembly version.
        /// </summary>
        public ProductLicense(string licenceKey, string progid, string version)
        {
            constructClass(licenceKey, progid, version);
        }

        /// <summary>
        /// Constructs the ProductLicense class when running the constructor
        /// </summary>
        /// <param name="licenceKey"></param>
        /// <param name="progid"></param>
        /// <param name="version"></param>
        private void constructClass(string licenceKey, string progid, string version)
        {
            _ProgID = progid;
            _appversion = version;
            _licenceKey = licenceKey;
            // Order matters here. _licfile must hold the bare name before buildLicPath prefixes
            // the folder, since a second prefix would double the path. GetStatus must come last
            // because it uses the full path.
            _licfile = progid + ".lic";
            buildLicPath();
            GetStatus();
        }

        #region Public Functions

        /// <summary>
        /// Sends a message to the licence server to say that the entry point application has closed.
        /// </summary>
        public bool Close()
        {
            lastresult = lastmsg = String.Empty;
            // On failure, status and allowed keep their previous values.
            if (!Win32.tms_CloseApp(_url, _ProgID, _licenceKey))
            {
                // Problems
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;

                return false;
            }

            status = "Closed";
            allowed = false;

            return true;
        }

        /// <summary>
        /// Called when the programme is uninstalled. The TMS will stop any program using this licence key.
        /// </summary>
        public bool Uninstall()
        {
            lastresult = lastmsg = String.Empty;
            if (!Win32.tms_Uninstall(_url, _ProgID, _licenceKey))
            {
                // Problems
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;
                return false;
            }

            // Uninstall was ok
            status = "Closed";
            allowed = false;
            deleteLicFile();
            // With the key cleared, a later file check accepts any key the file holds.
            _licenceKey = "";
            return true;
        }

        /// <summary>
        /// Allows the entry application to provide a new licence key. The function will return true if the 
        /// key passed is valid. If the function returns false, Lastresult can be queried for more 
        /// information about the failure.
        /// </summary>
        /// <param name="licenceKey"></param>
        public bool SetLicence(string licenceKey)
        {
            lastresult = lastmsg = String.Empty;

            // Delete the old licence details
            deleteLicFile();

            // Check if we can get the licence details again
            try
            {
                if (Win32.tms_GetStatus(_url, _authkey, _ProgID, _appversion, licenceKey, _licfile))
                {
                    // Valid Licence Key
                    _licenceKey = licenceKey;

                    // Get the status from the Licence details
                    GetStatus();
                    return true;
                }
                else
                {
                    // Invalid Key
                    lastmsg = PtrToString(Win32.tms_GetLastMsg());
                    // The failure reason is field 4 of the message. It is empty if the message has
                    // fewer fields.
                    lastresult = GetItem(lastmsg, 4);
                    return false;
                }
            }
            catch
            {
                // Failed to get Licence Details
                lastresult = lastmsg = String.Format("failed to set licence details path={0}", _licfile);
                return false;
            }
        }

        #region TMS Info specific functions

        /// <summary>
        /// Allows the programmer to set three pieces of info (strings) that will be send to TMS server along with data 
        /// collected about machine and user. This info could be anything, e.g. user ID, machine ID, Location info etc. 
        /// The client program does not need to display this info. This is meant to be used in conjunction with Get_Info 
        /// and Get_Info and TMS management console, specially in Node Lock schemes.
        /// </summary>
        public bool SetInfo(string Info1, string Info2, string Info3)
        {
            lastresult = lastmsg = String.Empty;

            if (Win32.tms_SetInfo(_url, _ProgID, Info1, Info2, Info3))
            {
                // Info sent to TMS
                return true;
            }
            else
            {
                // Problem sending info
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;
                return false;
            }
        }

        /// <summary>
        /// Gets the info from TMS for the current Licence Key.
        /// The string returned is CommaSeperated or string.empty on an error.
        /// </summary>
        public string GetInfo()
        {
            lastresult = lastmsg = String.Empty;

            // On success the text is returned and Lastresult stays empty. A non-empty Lastresult
            // marks a failure.
            if (Win32.tms_GetInfo(_url, _ProgID))
            {
                // Success getting the info
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                return lastmsg;
            }
            else
            {
                // Problem getting info
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;
                return String.Empty;
            }
        }

        #endregion

        /// <summary>
        /// Allows the client program to send the publisher a feedback in XML format.
        /// </summary>
        public bool SendFeedback(string Name, string Email, string Feedback)
        {
            lastresult = lastmsg = String.Empty;

            if (Win32.tms_SendFeedback(_url, _ProgID, Name, Email, Feedback))
            {
                // Feedback sent to TMS
                return true;
            }
            else
            {
                // Problem sending feedback
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;
                return false;
            }
        }

        /// <summary>
        /// Gets the product update info from the TMS for the product. 
        /// The publisher must have set this up for this to be successful. 
        /// If successful this function returns the value sent by the TMS. 
        /// If it fails it returns an empty string and Lastresult holds the reason. 
        /// The return value is as follows; 
        ///     OK =, MAJOR = new or major version available for upgrade, MINOR = new minor update available for upgrade
        /// </summary>
        public string GetProdVer()
        {
            lastresult = lastmsg = String.Empty;

            if (Win32.tms_GetProdVer(_url, _ProgID))
            {
                // Success getting the product version
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                return lastmsg;
            }
            else
            {
                // Problem getting info
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;
                return String.Empty;
            }
        }

        /// <summary>
        /// Allows the client program to search the TMS Service URL for its API version. 
        /// This is similar to a ping.
        /// </summary>
        public string GetAPIVer()
        {
            lastresult = lastmsg = String.Empty;

            if (Win32.tms_GetAPIVer(_url))
            {
                // Success getting the API version
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                return lastmsg;
            }
            else
            {
                // Problem getting info
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                lastresult = lastmsg;
                return String.Empty;
            }
        }

        /// <summary>
        /// Gets the Device ID for the current machine. 
        /// The DeviceID is a unique identifier for each machine generated from its hardware signatures.
        /// </summary>
        public string GetDeviceID()
        {
            lastresult = lastmsg = String.Empty;
            // This call has no success flag, so the pointer is read directly.
            return PtrToString(Win32.tms_GetDeviceID());
        }
        #endregion

        #region Private Functions

        /// <summary>
        /// This function represent the step of accessing the Licence and interogating the different fields to decide 
        /// if the Programme ID is allowed to run, what Status is should display and when is expires.
        /// 
        /// If it cannot find a valid licence in the file folder it will attempt to access the Internet to get a valid 
        /// licence. This process also registers the use of the unit with the Licence Server. 
        /// </summary>
        private void GetStatus()
        {
            // Cleared first so every failure path leaves allowed false. An empty status marks a
            // file check that did not succeed.
            status = String.Empty; 
            allowed = false;

            // Try and Descrypt the file in the local folder
            if (Win32.tms_Decrypt(_authkey, _licfile))
            {
                // Licence File exists and is decrypted: Check Contents
                lastmsg = PtrToString(Win32.tms_GetLastMsg());
                string[] rtnarray = ParseCsvRow(lastmsg);

                // Decrypted file row layout: [5] programme id, [7] key, [8] a date that must still
                // lie ahead. An empty _licenceKey accepts whatever key the file holds, and that
                // key is then adopted.
                if ((_ProgID==rtnarray[5])&&((_licenceKey==rtnarray[7])||(_licenceKey==string.Empty))&&(DateTime.Compare(DateTime.Now, Convert.ToDateTime(rtnarray[8]))<0)) 
                {
                    _licenceKey = rtnarray[7];
                    // Only "T" in field 0 grants use. Any other value leaves allowed false, which
                    // sends control to the online check below.
                    allowed = (rtnarray[0]=="T");
                    source = "File"; 
                    options = rtnarray[6];
                    // If fields 2–4 are not all numbers, status stays empty and the online check
                    // runs. Any expiry parts assigned before the failing field remain set.
                    try
                    {
                        _expireYear = Convert.ToInt32(rtnarray[2]);
                        _expireMonth = Convert.ToInt32(rtnarray[3]);
                        _expireDay = Convert.ToInt32(rtnarray[4]);
                        status = rtnarray[1];
                    }
                    catch { }
                }
            }

            // Runs when the file was missing, undecryptable, mismatched or not granting use. The
            // file is deleted first so that the same file cannot be decrypted again on a later
            // check.
            if (status == String.Empty || !allowed)
            {
                // Delete the existing licence file 
                deleteLicFile();

                // check if we can get the data from the web
                try
                {
                    // The online row layout differs from the file row: [0] status, [1] expiry
                    // date, [2] options, [3] source. allowed is the call's return value, not a
                    // field of the row.
                    allowed = Win32.tms_GetStatus(_url, _authkey, _ProgID, _appversion, _licenceKey, _licfile);
                    lastmsg = PtrToString(Win32.tms_GetLastMsg());
                    string[] rtnarray = ParseCsvRow(lastmsg);
                    status = rtnarray[0];
                    source = rtnarray[3];
                    options = rtnarray[2];
                    if (rtnarray[1] != String.Empty)
                    {
                        try
                        {
                            // Only the date parts are kept. An expiry text that does not parse
                            // makes the licence count as expired with no date.
                            DateTime expiredate = Convert.ToDateTime(rtnarray[1] + " 23:59:59");
                            _expireYear = expiredate.Year;
                            _expireMonth = expiredate.Month;
                            _expireDay = expiredate.Day;
                        }
                        catch
                        {
                            allowed = false;
                            status = "Expired";
                            _expireYear = _expireMonth = _expireDay = 0;
                        }
                    }
                    else
                    {
                        // An empty expiry means no end date. Expiredays then gives 999 and Expires
                        // gives "Never" while allowed, or -1 and "Expired" otherwise.
                        _expireYear = _expireMonth = _expireDay = 0;
                    }
                }
                catch
                {
                    allowed = false;
                    lastmsg = String.Format("failed to get licence details path={0}", _licfile);
                    status = "Failed";
                }
            }
        }

        private String GetItem(string msg, int index)
        {
            try
            {
                string[] thisRow = ParseCsvRow(msg);
                // An index beyond the row, or a null message, gives an empty string rather than an
                // exception.
                return thisRow[index];
            }
            catch
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// A zero pointer yields null, not an empty string.
        /// </summary>
        private static String PtrToString(IntPtr ptr)
        {
            try
            {
                string thisString = Marshal.PtrToStringUni(ptr);
                return thisString;
            }
            catch
            {
                return String.Empty;
            }
        }
        private void deleteLicFile()
        {
            // Delete the old licence file 
            try
            {
                File.Delete(_licfile);
            }
            catch { }
        }
        private void buildLicPath()
        {
            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            // Example: a 32-bit process on 64-bit Windows gets "C:\Program Files (x86)", which
            // becomes "C:\Program Files". The " (x86)" form is replaced first; reversing the two
            // Replace calls would leave " (x86)" behind in the mapped path.
            string programFiles = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Replace(" (x86)", "");

            // Replace the beginning of the path with the \\user\\appdata folder
            currentDirectory = currentDirectory.Replace(programFiles + " (x86)", System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
            // Paths under Program Files move to ApplicationData. Any other working directory is
            // used as it is, as it is where there is no Program Files folder (Mono gives "").
            if (programFiles != String.Empty)
                currentDirectory = currentDirectory.Replace(programFiles, System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));

            // Create the folder if it does not exist
            try { Directory.CreateDirectory(currentDirectory); }
            catch { }

            // Return the Licence File path
            _licfile = currentDirectory + @"\" + _licfile;
        }

        /// <summary>
        /// Splits a comma separated row, keeping commas that appear inside quote marks.
        /// The principle is:
        ///  - if a comma spderates a string add a element to the string array
        ///  - Else ignore. 
        /// </summary>
        /// <param name="r"></param>
        /// <returns></returns>
        private String[] ParseCsvRow(string r)
        {
            // Example: a,"b,c",d gives ["a", "b,c", "d"]. An empty input gives one empty field,
            // and a null input throws.
            string[] ret;
            List<string> tmp = new List<string>();
            bool openQt = false;
            string combo = "";

            ret = r.Split(',');
            foreach (string s in ret)
            {
                string s_ = s;//use a temporary string because of foreach

                if (openQt)
                {
                    if (s_.EndsWith("\""))
                    {
                        combo += "," + s_.Substring(0, s_.Length - 1);
                        tmp.Add(combo);
                        combo = "";
                        openQt = false;
                    }
                    else
                    {
                        combo += "," + s_;
                    }
                }
                else
                {
                    if (s_.StartsWith("\"") && s_.EndsWith("\""))//properly quoted starts and ends, remove them
                    {
                        // A field ending in exactly two quotes has an escaped final quote, so the
                        // field stays open across the next comma. A bare "" is an empty quoted
                        // value.
                        if (s_.EndsWith("\"\"") && !s_.EndsWith("\"\"\"") && s_ != "\"\"")//but if it contains escaped quotes, don't remove them
                        {
                            openQt = true;
                            combo = s_;
                        }
                        else tmp.Add(s_.Substring(1, s_.Length - 2));
                    }
                    else if (s_.StartsWith("\"") && !s_.EndsWith("\""))//quoted, starts, but no end; might have a comma inside it
                    {
                        openQt = true;
                        combo += s_.Substring(1);
                    }
                    else tmp.Add(s_);//if it made it this far, just add it to the results
                }
            }

            return tmp.ToArray();
        }
        #endregion
    }
}
