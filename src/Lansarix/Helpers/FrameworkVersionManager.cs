/*
 * Warns users of older Windows releases that support is ending and, on Windows 7, makes sure .NET
 * Framework 4.6.1 or later is present. TellTheFate and MakeTheFortune both detect the OS, pick a
 * message language from the installed UI culture and show a localized notice. They differ in how a
 * missing framework gets installed: TellTheFate asks first, downloads a web installer to the temp
 * folder and starts it only after a signature check, while MakeTheFortune quietly starts a local
 * offline installer. Framework detection reads the Release value from the registry and maps it to
 * a FrameworkVersion through fixed thresholds.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Windows;
using Microsoft.Win32;
using Lansarix.Extensions;

namespace Lansarix.Helpers
{
    public class FrameworkVersionManager
    {
        /// <summary>
        /// Members are declared in ascending order from 4.0 to 4.7.2; IsOldFramework names the
        /// members that count as new enough one by one instead of comparing their order.
        /// </summary>
        public enum FrameworkVersion
        {
            v40, v45, v451, v452, v46, v461, v462, v47, v471, v472
        };

        private const string FrameworkMicrosoftPath = "https://www.microsoft.com/ru-ru/download/details.aspx?id=42642";
        /// <summary>
        /// Address TellTheFate downloads the framework installer from; the file is saved as
        /// dotNet461setup.exe in the temp folder.
        /// </summary>
        private const string FrameworkInstallerWeb = @"http://chilp.it/ca5e73f";
        private const string FrameworkInstallerOffline = @"http://chilp.it/714eb8f";

        /// <summary>
        /// End-of-support notice keyed by two-letter ISO language code, where {0} is the program
        /// name and {1} the formatted date. Its key set alone decides the fallback to English for
        /// all three tables, so the other two tables need the same eight keys or their lookup
        /// throws KeyNotFoundException.
        /// </summary>
        private readonly Dictionary<string, string> _xpText = new Dictionary<string, string>()
        {
            {"ru", "Доводим до Вашего сведения, что с {1} будет прекращена поддержка приложения {0} в операционной системе Windows ХР."},
            {"en", "Please be advised that from {1} the {0} app will no longer be available on Windows ХР."},
            {"tr", "{1}'den itibaren Windows XP işletim sistemindeki {0} uygulamasının desteğinin kesileceğini bildiriyoruz."},
            {"hu", "Értesítjük kedves Látogatóinkat, hogy {1} megszűnik az {0} alkalmazás támogatása a Windows ХР operációs rendszerben."},
            {"ro", "Vă aducem la cunoștință că, începând cu {1}, suportul aplicației {0} în sistemul de operare Windows XP va fi anulat."},
            {"uz", "Sizga shuni ma'lum qilamizki, {1} boshlab Windows XP operatsion tizimida ishlaydigan {0} ilovasini qo'llab-quvvatlanishi to'xtatiladi."},
            {"pl", "Informujemy Państwo, że od {1} zostanie przerwana obsługa aplikacji {0} w systemie operacyjnym Windows XP."},
            {"lv", "Vēlamies Jums paziņot, ka, sākot ar {1}, tiek pārtraukts atbalsts aplikācijai {0} operētājsistēmā Windows XP. "}
        };

        /// <summary>
        /// Same notice for Vista, with the same placeholders and keys as _xpText.
        /// </summary>
        private readonly Dictionary<string, string> _vistaText = new Dictionary<string, string>()
        {
            {"ru", "Доводим до Вашего сведения, что с {1} будет прекращена поддержка приложения {0} в операционной системе Windows Vista."},
            {"en", "Please be advised that from {1} the {0} app will no longer be available on Windows Vista."},
            {"tr", "{1}'den itibaren Windows Vista işletim sistemindeki {0} uygulamasının desteğinin kesileceğini bildiriyoruz."},
            {"hu", "Értesítjük kedves Látogatóinkat, hogy {1} megszűnik az {0} alkalmazás támogatása a Windows Vista operációs rendszerben."},
            {"ro", "Vă aducem la cunoștință că, începând cu {1}, suportul aplicației {0} în sistemul de operare Windows Vista va fi anulat."},
            {"uz", "Sizga shuni ma'lum qilamizki, {1} boshlab Windows Vista operatsion tizimida ishlaydigan {0} ilovasini qo'llab-quvvatlanishi to'xtatiladi."},
            {"pl", "Informujemy Państwo, że od {1} zostanie przerwana obsługa aplikacji {0} w systemie operacyjnym Windows Vista."},
            {"lv", "Vēlamies Jums paziņot, ka, sākot ar {1}, tiek pārtraukts atbalsts aplikācijai {0} operētājsistēmā Windows Vista. "}
        };

        /// <summary>
        /// Windows 7 prompt where {0} is the program name, {1} the required framework version text
        /// and {2} the date; unlike the other two tables, the date is the third argument.
        /// </summary>
        private readonly Dictionary<string, string> _sevenText = new Dictionary<string, string>()
        {
            {"ru", "Доводим до Вашего сведения, что с {2}  приложение {0} для работы требует .NET Framework {1}.  Для установки .NET Framework {1}  нажмите OK."},
            {"en", "Please be advised that from {2} you will need to install .NET Framework {1}. to use the {0} app. To install .NET Framework {1}, press OK."},
            {"tr", "{2}'den itibaren {0} uygulaması NET Framework {1}'yi gerektirir.NET Framework {1}'yi yüklemek için Tamam'ı tıklayın."},
            {"hu", "Értesítjük kedves Látogatóinkat, hogy {2}  az {0} alkalmazás működéséhez a .NET Framework {1}. operációs rendszerre lesz szükségük. A .NET Framework {1} operációs  rendszer telepítéséhez nyomja meg az „OK” nyomógombot."},
            {"ro", "Vă aducem la cunoștință că începând cu {2}  aplicația {0} necesită  NET Framework {1}. Pentru a instala  NET Framework {1}, faceți clic pe OK."},
            {"uz", "Sizga shuni ma'lum qilamizki, {2} boshlab {0} ilovasi ishlatilishi uchun .NET Framework {1} ni talab qiladi. .NET Framework {1} ni o'rnatib olish uchun OK tugmasiga bosing."},
            {"pl", "Informujemy Państwo, że od {2} trzeba będzie zainstalować NET Framework {1}., żeby korzystać z aplikacji {0}. Aby zainstalować .NET Framework {1}, należy nacisnąć OK."},
            {"lv", "Vēlamies Jums paziņot, ka, sākot ar {2}, {0} aplikācijai ir nepieciešams uzstādīt vai atjaunināt līdz .NET Framework {1}. .NET Framework {1}. uzstādīšanai noklikšķiniet OK."}
        };

        /// <summary>
        /// Only the Windows 7 branch with an old framework does further work: it asks for consent,
        /// then downloads, verifies and launches the installer. Every other OS leaves after at most
        /// one message box.
        /// </summary>
        public async void TellTheFate(string programName)
        {
            var osVersion = WindowsVersion.GetOsVersion();
            // Russian, Ukrainian and Belarusian UI cultures all share the Russian text; for
            // example, an installed "uk" culture yields "ru".
            var languageISO = CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.In("ru", "uk", "be") ? "ru" : CultureInfo.InstalledUICulture.TwoLetterISOLanguageName;
            var lastOsDate = new DateTime(2018, 2, 12);
            // The date is formatted with the chosen culture before the English fallback below, so
            // a German UI, for example, shows the English text with a German short date.
            var dateString = lastOsDate.ToString("d", new CultureInfo(languageISO));
            // The texts are in eight languages; any other gets the English one.
            if (!_xpText.ContainsKey(languageISO)) languageISO = "en";
            // XP is tested before Vista and Windows 7, and only one branch runs.
            if (osVersion.IsWindowsXP())
            {
                MessageBox.Show(_xpText[languageISO].format(programName, dateString), String.Empty, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            else if (osVersion.IsWindowsVista())
            {
                MessageBox.Show(_vistaText[languageISO].format(programName, dateString), String.Empty, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            else
            {
                if (osVersion.IsWindows7())
                {
                    if (IsOldFramework())
                    {
                        // Cancel is the preselected result; choosing it leaves the method before
                        // anything is downloaded.
                        if (MessageBox.Show(_sevenText[languageISO].format(programName, "4.6.1", dateString), String.Empty, MessageBoxButton.OKCancel, MessageBoxImage.Asterisk, MessageBoxResult.Cancel) == MessageBoxResult.Cancel)
                            return;

                        // Fixed file name in the user's temp folder, so each download overwrites
                        // the file from an earlier one.
                        var temppath = Path.GetTempPath() + "dotNet461setup.exe";
                        try
                        {
                            await DownloadFile(FrameworkInstallerWeb, temppath);
                        }
                        catch (Exception ex)
                        {
                            // Any download failure, such as a network or write error, is shown as
                            // its message, and the method stops before any launch.
                            MessageBox.Show(ex.Message, String.Empty, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                        // The installer comes over plain HTTP, so it runs only when Windows
                        // verifies its Authenticode signature and the signer is Microsoft.
                        if (File.Exists(temppath) && IsSignedByMicrosoft(temppath))
                        {
                            Process.Start(temppath);
                        }
                    }
                }
                else if (osVersion.IsNewNtWindows())
                {
                }
            }
        }

        /// <summary>
        /// Like TellTheFate but without a consent dialog: once XP and Vista are ruled out, any OS
        /// whose framework is below 4.6.1 gets the offline installer started silently.
        /// </summary>
        public void MakeTheFortune(string programName)
        {
            var osVersion = WindowsVersion.GetOsVersion();
            var languageISO = CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.In("ru", "uk", "be") ? "ru" : CultureInfo.InstalledUICulture.TwoLetterISOLanguageName;
            var lastOsDate = new DateTime(2018, 2, 12);
            var dateString = lastOsDate.ToString("d", new CultureInfo(languageISO));
            if (!_xpText.ContainsKey(languageISO)) languageISO = "en";

            if (osVersion.IsWindowsXP())
            {
                MessageBox.Show(_xpText[languageISO].format(programName, dateString), String.Empty, MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            if (osVersion.IsWindowsVista())
            {
                MessageBox.Show(_vistaText[languageISO].format(programName, dateString), String.Empty, MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            if (IsOldFramework())
            {
                // Relative path, so it resolves against the process's current working directory.
                var src = "NDP461-KB3102436-x86-x64-AllOS-ENU.exe";
                if (File.Exists(src))
                {
                    // The installer runs without UI and without rebooting, and this method does
                    // not wait for it to finish.
                    Process.Start(src, "/quiet /norestart");
                }
                else
                {
                    MessageBox.Show(".Net Framework installer not found!");
                }
            }
        }

        /// <summary>
        /// True for anything below 4.6.1, including the v40 result for a missing registry key. For
        /// example, Release 394802 maps to v462 and gives false, while 393295 maps to v46 and gives
        /// true.
        /// </summary>
        public bool IsOldFramework()
        {
            return Get45PlusFromRegistry().NotIn(FrameworkVersion.v461, FrameworkVersion.v462, FrameworkVersion.v47, FrameworkVersion.v471, FrameworkVersion.v472);
        }

        public FrameworkVersionManager.FrameworkVersion Get45PlusFromRegistry()
        {
            // Reads the 32-bit view of HKLM; a missing Full key leaves ndpKey null, which the
            // null-conditional below turns into v40.
            using (var ndpKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"))
            {
                if (ndpKey?.GetValue("Release") != null)
                {
                    // The unboxing cast expects Release to be stored as a DWORD; any other value
                    // kind throws InvalidCastException.
                    return CheckFor45PlusVersion((int)ndpKey.GetValue("Release"));
                }
                else
                {
                    return FrameworkVersion.v40;
                }
            }
        }

        // Checking the version using >= enables forward compatibility.  
        FrameworkVersion CheckFor45PlusVersion(int releaseKey)
        {
            // Thresholds are tested from highest to lowest, so the first match is the newest
            // version the key reaches. For example, 461310 fails 461808 but passes 461308 and
            // returns v471.
            if (releaseKey >= 461808)
                return FrameworkVersion.v472;
            if (releaseKey >= 461308)
                return FrameworkVersion.v471;
            if (releaseKey >= 460798)
                return FrameworkVersion.v47;
            if (releaseKey >= 394802)
                return FrameworkVersion.v462;
            if (releaseKey >= 394254)
                return FrameworkVersion.v461;
            if (releaseKey >= 393295)
                return FrameworkVersion.v46;
            if (releaseKey >= 379893)
                return FrameworkVersion.v452;
            if (releaseKey >= 378675)
                return FrameworkVersion.v451;
            if (releaseKey >= 378389)
                return FrameworkVersion.v45;
            // This code should never execute. A non-null release key should mean  
            // that 4.5 or later is installed.  
            return FrameworkVersion.v40;
        }

        /// <summary>
        /// Maps each enum member to its dotted version text; a value outside the enum, such as a
        /// cast integer, gives "Unknown".
        /// </summary>
        public string FrameworkVersionString(FrameworkVersion version)
        {
            switch (version)
            {
                case FrameworkVersion.v40:
                    return "4.0";
                case FrameworkVersion.v45:
                    return "4.5";
                case FrameworkVersion.v451:
                    return "4.5.1";
                case FrameworkVersion.v452:
                    return "4.5.2";
                case FrameworkVersion.v46:
                    return "4.6";
                case FrameworkVersion.v461:
                    return "4.6.1";
                case FrameworkVersion.v462:
                    return "4.6.2";
                case FrameworkVersion.v47:
                    return "4.7";
                case FrameworkVersion.v471:
                    return "4.7.1";
                case FrameworkVersion.v472:
                    return "4.7.2";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Managed mirror of the native file-info struct that WinVerifyTrust reads; the fields must
        /// keep this order, and StructSize must equal the marshalled size.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private class WinTrustFileInfo
        {
            public int StructSize = Marshal.SizeOf(typeof(WinTrustFileInfo));
            public string FilePath;
            public IntPtr FileHandle, KnownSubject;
        }

        /// <summary>
        /// Managed mirror of the trust-data struct handed to WinVerifyTrust; its field order
        /// follows the native layout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private class WinTrustData
        {
            public int StructSize = Marshal.SizeOf(typeof(WinTrustData));
            public IntPtr PolicyCallbackData, SipClientData;
            public int UiChoice = 2, RevocationChecks, UnionChoice = 1; // no UI, a file
            public IntPtr FileInfo;
            public int StateAction;
            public IntPtr StateData, UrlReference;
            public int ProvFlags, UiContext;
        }

        /// <summary>
        /// Returns 0 when the file's signature verifies; any other value is a failure code.
        /// </summary>
        [DllImport("wintrust.dll")]
        private static extern int WinVerifyTrust(IntPtr hwnd, [MarshalAs(UnmanagedType.LPStruct)] Guid actionId, WinTrustData data);

        private static bool IsSignedByMicrosoft(string path)
        {
            // Action identifier named for the generic verify action; it tells WinVerifyTrust which
            // policy to apply.
            var verifyV2 = new Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE");
            // The file-info struct lives in unmanaged memory because WinTrustData holds only a
            // pointer to it; the finally block frees that memory on every path.
            var data = new WinTrustData { FileInfo = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinTrustFileInfo))) };
            try
            {
                // false because the freshly allocated block holds no earlier structure to release.
                Marshal.StructureToPtr(new WinTrustFileInfo { FilePath = path }, data.FileInfo, false);
                // Both checks must pass. The && skips reading the certificate when verification
                // fails, and the subject test is a substring match on the signer's distinguished
                // name.
                return WinVerifyTrust(IntPtr.Zero, verifyV2, data) == 0
                    && X509Certificate.CreateFromSignedFile(path).Subject.Contains("O=Microsoft Corporation");
            }
            finally
            {
                // DestroyStructure frees the marshalled FilePath string before the block itself is
                // released.
                Marshal.DestroyStructure(data.FileInfo, typeof(WinTrustFileInfo));
                Marshal.FreeHGlobal(data.FileInfo);
            }
        }

        /// <summary>
        /// Creates a missing target directory first, then downloads; any download exception
        /// propagates to the awaiting caller.
        /// </summary>
        public async Task DownloadFile(string url, string localPath)
        {
            using (var client = new WebClient())
            {
                var fileInfo = new FileInfo(localPath);
                if (fileInfo.Directory != null && !fileInfo.Directory.Exists)
                {
                    fileInfo.Directory?.Create();
                }
                await client.DownloadFileTaskAsync(url, localPath);
            }
        }
    }
}
