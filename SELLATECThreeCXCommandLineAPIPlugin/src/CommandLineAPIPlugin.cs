/*
 * Loads as a phone-client CRM plugin that, on each call state change, starts an external program
 * whose path comes from the registry, passing the call's state, other party number, direction and
 * ID as command-line switches. Loader creates the single static instance, which subscribes to call
 * events, then reads the log folder, log level and program path from the registry, and only then
 * runs the license check. All members share that one instance. An empty program path is the switch
 * that turns invocations off, and a missing path, a nonexistent program file or a failed license
 * each clear it. Log filters messages by the configured level before passing them to LogHelper.
 */
using System;
using System.Text;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using Microsoft.Win32;
using MyPhonePlugins;
using SELLATEC.Helpers;

namespace SELLATEC.ThreeCX.CommandLineAPIPlugin
{
    public class CommandLineAPIPlugin
    {
        [CRMPluginLoader()]
        public class MyCommandLineAPIPlugin
        {
            private const string scLICENSE_PRODUCTNAME = "GoldLinkTo3CX";
            private const string scLICENSE_MAJORVERSION = "4";

            /// <summary>
            /// Single shared instance: every static method dereferences it, so it must be assigned
            /// before any of them runs.
            /// </summary>
            private static MyCommandLineAPIPlugin instance;

            private IMyPhoneCallHandler callHandler;
            /*
             * Le chemin complet vers l'exécutable appelé par le plugin CommandLine API
             * (typiquement "C:\3cx2crm.bat"). Si la valeur est absente ou vide, les invocations sont ignorées.
             */
            private string callNotifierPath = "";
            /*
            * le chemin d'accès au fichier de log (default=%AppData%\3CXCommandLineAPIPlugin\Logs)
            */
            private string CommandLineAPILogPath = "";
            /*
             * le nom du fichier de log (default=3CXCommandLineAPIPlugin.log)
             */
            private string callNotifierLogName = "";
            /*
             * Les traces voulues
             * */
            enum logLevelEnum
            {
                ImportantEvents,
                AllEvents
            };
            /// <summary>
            /// Compared numerically in Log, where ImportantEvents is 0 and AllEvents is 1, so a
            /// higher setting lets more messages through; it stays at ImportantEvents when the
            /// registry value is missing, unreadable or unrecognised.
            /// </summary>
            private logLevelEnum CommandLineAPILogLevel;

            [CRMPluginInitializer()]
            static public void Loader(IMyPhoneCallHandler callHandler)
            {
                // Assigned first because SetUpInstanceFromRegistry, CheckLicense and Log all read
                // instance; the constructor registers the call event handler here, before any
                // configuration is read.
                instance = new MyCommandLineAPIPlugin(callHandler);

                // Registry reading must come before the license check: it sets callNotifierPath,
                // and a failed check clears it afterwards, whereas the reverse order would let a
                // valid registry path overwrite the license result.
                SetUpInstanceFromRegistry();

                try
                {
                    CheckLicense(scLICENSE_PRODUCTNAME, scLICENSE_MAJORVERSION);
                }
                catch (Exception ex)
                {
                    // An exception from the license check is treated like an invalid license: the
                    // program path is cleared, so every later call event is ignored.
                    string resultText = @"ERROR loading license: " + ex.Message;
                    instance.callNotifierPath = "";
                    resultText = resultText + "\r\nNo valid license. Plugin invocations will be ignored.";
                    Log(logLevelEnum.ImportantEvents, resultText);
                }

            }

            private MyCommandLineAPIPlugin(IMyPhoneCallHandler callHandler)
            {
                this.callHandler = callHandler;
                callHandler.OnCallStatusChanged += new CallInfoHandler(callHandler_OnCallStatusChanged);
            }

            /// <summary>
            /// Builds a command line from the call status and starts the configured program without
            /// waiting for it. The private constructor is only called from Loader, so this object
            /// is instance, and reading instance.callNotifierPath sees any clearing done by setup
            /// or the license check.
            /// </summary>
            void callHandler_OnCallStatusChanged(object sender, CallStatus callInfo)
            {
                // if license not validated (or process failed for some reason) and callNotifierPath not read from registry => exit

                if (String.IsNullOrEmpty(instance.callNotifierPath))
                {
                    // Logged only at AllEvents level, so under the default level these skipped
                    // events leave no trace.
                    Log(logLevelEnum.AllEvents, @"Ignoring call status change (" + callInfo.State.ToString() + @") because callNotifierPath not set.");
                    return;
                }

                // Handle state argument
                string stateArg;
                // Dialing and Ringing both map to S, Connected to C and Disconnected to E; any
                // other state returns without starting anything.
                switch (callInfo.State)
                {
                    case CallState.Dialing:
                    case CallState.Ringing:
                        stateArg = "/N:S ";
                        break;
                    case CallState.Connected:
                        stateArg = "/N:C ";
                        break;
                    case CallState.Disconnected:
                        stateArg = "/N:E ";
                        break;
                    default:
                        Log(logLevelEnum.AllEvents, @"Unhandled call state '" + callInfo.State.ToString() + @"'received. Ignoring.");
                        return;
                }

                // Handle other party number argument
                string numberArg = "/C:" + SanitizeArgument(callInfo.OtherPartyNumber) + " ";

                // Handle call type argument
                string typeArg;
                if (callInfo.Incoming)
                    typeArg = "/T:I ";
                else
                    typeArg = "/T:O ";

                // Handle call ID argument
                string idArg = "/I:" + callInfo.CallID + " ";

                // For an incoming ringing call from 0123 with call ID 42, this gives "/N:S /C:0123
                // /T:I /I:42 ", with each switch followed by one space, including a trailing one.
                string invokeArguments = stateArg + numberArg + typeArg + idArg;

                Log(logLevelEnum.AllEvents, @"Invoking " + instance.callNotifierPath + " " + invokeArguments);

                try
                {
                    // Process.Start can return null when no new process is created, hence the
                    // null-conditional; Dispose only releases the handle, the started program
                    // keeps running, and its exit code is never checked.
                    System.Diagnostics.Process.Start(instance.callNotifierPath, invokeArguments)?.Dispose();
                }
                catch (Exception exception)
                {
                    // Launch failures are logged at ImportantEvents and swallowed, so no exception
                    // leaves the event handler.
                    Log(logLevelEnum.ImportantEvents,
                        @"Failed to invoke " + instance.callNotifierPath + " " + invokeArguments + "\r\n  " + exception.Message);
                }
            }

            /// <summary>
            /// Drops whitespace and the listed characters, which are special on a Windows command
            /// line, instead of quoting them; null becomes empty. For example, "+33 1 (23)&amp;45"
            /// becomes "+3312345".
            /// </summary>
            private static string SanitizeArgument(string value)
            {
                if (value == null)
                    return "";
                StringBuilder builder = new StringBuilder();
                foreach (char character in value)
                {
                    if (Char.IsWhiteSpace(character) || "\"&|<>^%()!".IndexOf(character) >= 0)
                        continue;
                    builder.Append(character);
                }
                return builder.ToString();
            }

            /// <summary>
            /// Reads three values in order: log folder and log level from HKEY_CURRENT_USER, then
            /// the program path from HKEY_LOCAL_MACHINE. The log folder is settled first, so every
            /// message logged afterwards has a destination. Messages logged before the level is
            /// read are filtered at the default ImportantEvents level.
            /// </summary>
            private static void SetUpInstanceFromRegistry()
            {
                string keyPath = "";
                string keyName = "";
                string logMsg = "";

                // The location and product version are used only to stamp the "initialized" log
                // lines.
                string assemblyPath = Assembly.GetExecutingAssembly().Location;
                string assemblyVersion = FileVersionInfo.GetVersionInfo(assemblyPath).ProductVersion;
                /*
                * Initialse the default Log Path
                */
                string localLogPath = System.IO.Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                        @"3CXCommandLineAPIPlugin\Logs");
                /*
                * Initialise the default log level
                */
                logLevelEnum localLogLevel = logLevelEnum.ImportantEvents;
                /*
                * Initialise the log name
                */
                instance.callNotifierLogName = @"3CXCommandLineAPIPlugin.log";

                /*
                * Valeurs par défaut en attendant la lecture de la base de registre
                */
                instance.CommandLineAPILogLevel = localLogLevel;
                /*
                * Récupérer dans la clé suivante :
                * $(RegistryKey32or64)\CommandLineAPIPlugin.LogPath valeur chaine.
                * Si la valeur n'existe pas dans la clé, initialiser avec les chaines par défaut
                */
                keyPath = @"HKEY_CURRENT_USER\Software\3CX\CRM";
                keyName = @"CommandLineAPILogPath";
                try
                {
                    // Registry.GetValue returns null when the key is missing and the default ""
                    // when the value is missing; a non-string value makes the cast throw, and that
                    // lands in the catch below.
                    instance.CommandLineAPILogPath = (string)Microsoft.Win32.Registry.GetValue(keyPath, keyName, @"");
                }
                catch (Exception e)
                {
                    // The default path is assigned before logging so that these messages go to the
                    // default folder and not to an empty path.
                    instance.CommandLineAPILogPath = localLogPath;
                    Log(logLevelEnum.ImportantEvents, assemblyPath + " version " + assemblyVersion + " initialized.");
                    Log(logLevelEnum.ImportantEvents, @"Error reading registry " + keyPath + @"\" + keyName
                                                 + e.Message + "\r\n  Using default Log Path: " + instance.CommandLineAPILogPath + @".");

                }
                // Covers both a missing key (null) and a missing or empty value (""), falling back
                // to the default folder under the user's ApplicationData.
                if (String.IsNullOrEmpty(instance.CommandLineAPILogPath))
                {
                    instance.CommandLineAPILogPath = localLogPath;
                    Log(logLevelEnum.ImportantEvents, assemblyPath + " version " + assemblyVersion + " initialized.");
                    Log(logLevelEnum.ImportantEvents, keyPath + @"\" + keyName + @" not defined. "
                                                    + "\r\n  Using default Log Path: " + instance.CommandLineAPILogPath + @".");
                }
                else
                {
                    Log(logLevelEnum.ImportantEvents, assemblyPath + " version " + assemblyVersion + " initialized.");
                    Log(logLevelEnum.ImportantEvents, keyPath + @"\" + keyName + @" found. "
                                                    + "\r\n  Using path: " + instance.CommandLineAPILogPath + @".");
                }
                /*
                 * Récupérer dans la clé suivante :
                 * $(RegistryKey32or64)\CommandLineAPIPlugin.LogLevel valeur chaine.
                 * Si la valeur n'existe pas dans la clé, initialiser avec les chaines par défaut
                 * Traiter le cas ou la valeur ne correspond pas à une enum
                 */
                keyPath = @"HKEY_CURRENT_USER\Software\3CX\CRM";
                keyName = @"CommandLineAPILogLevel";
                string usrLogLevel = @"";
                try
                {
                    // Same fallback rules as the log path; on a read failure usrLogLevel keeps ""
                    // and the level stays ImportantEvents.
                    usrLogLevel = (string)Microsoft.Win32.Registry.GetValue(keyPath, keyName, @"");
                }
                catch (Exception e)
                {
                    Log(logLevelEnum.ImportantEvents, @"Error reading registry " + keyPath + @"\" + keyName
                                                    + e.Message + "\r\n  Using default Log Level : " + instance.CommandLineAPILogLevel.ToString() + @".");
                }
                if (String.IsNullOrEmpty(usrLogLevel))
                {
                    Log(logLevelEnum.ImportantEvents, keyPath + @"\" + keyName + @" not defined. "
                                                    + "\r\n  Using default Log Level : " + instance.CommandLineAPILogLevel.ToString() + @".");
                }
                else
                {
                    logMsg = keyPath + @"\" + keyName + @" found. "
                             + "\r\n  ";
                    // Matching is exact and case-sensitive, so "allevents" falls into default and
                    // is reported as unknown.
                    switch (usrLogLevel)
                    {
                        case "ImportantEvents":
                            instance.CommandLineAPILogLevel = logLevelEnum.ImportantEvents;
                            break;
                        case "AllEvents":
                            instance.CommandLineAPILogLevel = logLevelEnum.AllEvents;
                            break;
                        default:
                            instance.CommandLineAPILogLevel = logLevelEnum.ImportantEvents;
                            logMsg = logMsg + "Value '" + usrLogLevel
                                    + "' unknown (should be 'ImportantEvents' or 'AllEvents'). Will use default.\r\n  ";
                            break;
                    }
                    logMsg = logMsg + "Using Log Level: " + instance.CommandLineAPILogLevel.ToString() + @".";
                    Log(logLevelEnum.ImportantEvents, logMsg);
                }
                /*
                * Récupérer la valeur de CallNotifierPath dans la clé suivante :
                * $(RegistryKey32or64)\CommandLineAPIPlugin.CallNotifierPath valeur chaine.
                * Si la valeur n'existe pas dans la clé, initialiser la valeur du chemin d'accès a ""
                */
                keyPath = @"HKEY_LOCAL_MACHINE\Software\3CX\CRM";
                keyName = @"CallNotifierPath";
                try
                {
                    // Read from HKEY_LOCAL_MACHINE, unlike the two log settings, so the program
                    // path is per machine while logging is per user.
                    instance.callNotifierPath = (string)Microsoft.Win32.Registry.GetValue(keyPath, keyName, @"");
                }
                catch (Exception e)
                {
                    instance.callNotifierPath = @"";
                    Log(logLevelEnum.ImportantEvents, @"Error reading registry " + keyPath + @"\" + keyName
                                                    + e.Message + "\r\n  Plugin invocations will be ignored.");
                }
                // Returning early skips the file-existence check; invocations stay off until the
                // plugin is loaded again.
                if (String.IsNullOrEmpty(instance.callNotifierPath))
                {
                    Log(logLevelEnum.ImportantEvents, keyPath + @"\" + keyName + @" not defined. "
                                                    + "\r\n  Plugin invocations will be ignored.");
                    return;
                }

                logMsg = keyPath + @"\" + keyName + @" found. "
                          + "\r\n  ";

                // Existence is checked only here, at load: a program created later is not picked
                // up, and one deleted later makes Process.Start fail and log an error on each call
                // event.
                if (System.IO.File.Exists(instance.callNotifierPath))
                {
                    logMsg = logMsg + "Plugin invocations will call " + instance.callNotifierPath + @".";
                }
                else
                {
                    logMsg = logMsg + "However '" + instance.callNotifierPath + @"' does not exist, so plugin invocations will be ignored.";
                    instance.callNotifierPath = @"";
                }

                Log(logLevelEnum.ImportantEvents, logMsg);
            }
            /// <summary>
            /// Builds the license file path from the product name and major version, then leaves
            /// validation to modLicense.CheckLicense, passing most values by ref. Its returnMessage
            /// is logged whether or not the license is valid, and a false result clears the program
            /// path so call events are ignored.
            /// </summary>
            private static void CheckLicense(string ProductName, string MajorVersion)
            {
                string resultMessage;
                string customerName = "";
                string Version = "";
                string Content = "";
                DateTime Expiration = DateTime.UtcNow;
                DateTime Created = DateTime.UtcNow;
                int Version3CX = 0;
                int checkResult = 0;

                // With the constants above this gives CommonApplicationData\SELLATEC
                // Systems\GoldLinkTo3CX\GoldLinkTo3CX.4.lic.
                string fileName = System.IO.Path.Combine(
                            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                            "SELLATEC Systems\\" + ProductName + "\\" + ProductName + "." + MajorVersion + ".lic");

                bool licenseValid;
                //Initialisation de la varibale de retour utilisée pour loguer la licence
                string returnMessage = "";

                licenseValid = SELLATEC.Helpers.modLicense.CheckLicense(ref ProductName, ref MajorVersion, ref customerName,
                    ref Version, ref Content, ref Expiration, ref Created, Version3CX, fileName, ref checkResult, ref returnMessage);

                resultMessage = returnMessage;
                if (!licenseValid)
                {
                    instance.callNotifierPath = "";
                    resultMessage = resultMessage + "\r\nNo valid license. Plugin invocations will be ignored.";
                }

                Log(logLevelEnum.ImportantEvents, resultMessage);
            }

            /// <summary>
            /// Writes only if the configured level is at least the message level: with
            /// ImportantEvents (0), an AllEvents (1) message fails 0 &gt;= 1 and is dropped, while
            /// with AllEvents both kinds pass. The level name is prefixed to the text.
            /// </summary>
            private static void Log(logLevelEnum logLevel, string text)
            {
                if (instance.CommandLineAPILogLevel >= logLevel)
                    LogHelper.Log(instance.CommandLineAPILogPath, instance.callNotifierLogName, logLevel.ToString() + ": " + text);
            }
        }
    }
}
