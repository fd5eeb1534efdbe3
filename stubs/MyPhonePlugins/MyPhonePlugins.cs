// Stand-in for the phone client's plug-in API (not to be had here): the types that
// CommandLineAPIPlugin.cs uses, with only the members it calls.
using System;

namespace MyPhonePlugins
{
    /// <summary>Marks a class that the phone client loads as a plug-in.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class CRMPluginLoaderAttribute : Attribute
    {
    }

    /// <summary>Marks the static method that the client calls with its call handler.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class CRMPluginInitializerAttribute : Attribute
    {
    }

    public delegate void CallInfoHandler(object sender, CallStatus callInfo);

    public interface IMyPhoneCallHandler
    {
        event CallInfoHandler OnCallStatusChanged;
    }

    public enum CallState
    {
        Undefined,
        Dialing,
        Ringing,
        Connected,
        Disconnected
    }

    public class CallStatus
    {
        public CallState State { get; set; }
        public string OtherPartyNumber { get; set; }
        public bool Incoming { get; set; }
        public string CallID { get; set; }
    }
}
