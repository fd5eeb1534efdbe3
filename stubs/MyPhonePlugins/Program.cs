// Stand-in for the phone client: loads a plug-in assembly the way the client does, then raises
// one call event for each line read from standard input:
//   <state> <I|O> <call id> <other party's number, which may hold spaces>
using System;
using System.Reflection;

namespace MyPhonePlugins
{
    public class PhoneClient : IMyPhoneCallHandler
    {
        public event CallInfoHandler OnCallStatusChanged;

        /// <summary>Calls the initializer of every [CRMPluginLoader] class in the assembly with this handler.</summary>
        public void LoadPlugins(string assemblyPath)
        {
            foreach (Type type in Assembly.LoadFrom(assemblyPath).GetTypes())
            {
                if (!type.IsDefined(typeof(CRMPluginLoaderAttribute), false))
                    continue;
                foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static))
                    if (method.IsDefined(typeof(CRMPluginInitializerAttribute), false))
                        method.Invoke(null, new object[] { this });
            }
        }

        public void RaiseCallStatusChanged(CallStatus callInfo)
        {
            OnCallStatusChanged?.Invoke(this, callInfo);
        }

        /// <summary>Reads one event line; null when it cannot be read.</summary>
        private static CallStatus ParseEvent(string line)
        {
            string[] parts = line.Trim().Split(new[] { ' ' }, 4, StringSplitOptions.RemoveEmptyEntries);
            CallState state;
            if (parts.Length < 3 || !Enum.TryParse(parts[0], true, out state) || !Enum.IsDefined(typeof(CallState), state)
                || (parts[1] != "I" && parts[1] != "O"))
                return null;
            return new CallStatus
            {
                State = state,
                Incoming = parts[1] == "I",
                CallID = parts[2],
                OtherPartyNumber = parts.Length > 3 ? parts[3] : ""
            };
        }

        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("Usage: MyPhonePlugins.exe <plug-in assembly>");
                return 2;
            }
            PhoneClient client = new PhoneClient();
            client.LoadPlugins(args[0]);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                if (line.Trim().Length == 0)
                    continue;
                CallStatus callInfo = ParseEvent(line);
                if (callInfo == null)
                    Console.Error.WriteLine("Cannot read '" + line + "': expected <state> <I|O> <call id> <number>");
                else
                    client.RaiseCallStatusChanged(callInfo);
            }
            return 0;
        }
    }
}
