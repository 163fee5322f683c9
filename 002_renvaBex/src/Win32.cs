/*
 * Declares the entry points of the native tms.dll that ProductLicense calls to check, fetch and
 * give back licences and to talk to the licence server. Most calls return only a bool for success,
 * and their text result or error is then read through tms_GetLastMsg. CharSet.Auto marshals the
 * string arguments as Unicode on Windows NT-based systems.
 */
using System;
using System.Runtime.InteropServices;

namespace renvaBex
{
    class Win32
    {
        // ============
        // Exposed DLL functions
        // ============

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_GetStatus(String URL, String AuthKey, String ProdID, String ProdVer, String LicKey, String LicFile);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_Uninstall(String URL, String ProdID, String LicKey);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_CloseApp(String URL, String ProdID, String LicKey);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_SetInfo(String URL, String ProdID, String Info1, String Info2, String Info3);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_GetInfo(String URL, String ProdID);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_SendFeedback(String URL, String ProdID, String Name, String Email, String Feedback);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_GetProdVer(String URL, String ProdID);

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_GetAPIVer(String URL);

        /// <summary>
        /// Returns a pointer to the text of the preceding call, which ProductLicense reads as a
        /// Unicode string straight after each call.
        /// </summary>
        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr tms_GetLastMsg();

        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr tms_GetDeviceID();

        /// <summary>
        /// On success the last message holds the decrypted licence as a comma separated row, which
        /// GetStatus checks field by field.
        /// </summary>
        [DllImport("tms.dll", CharSet = CharSet.Auto)]
        public static extern bool tms_Decrypt(String AuthKey, String LicFile);
    }
}
