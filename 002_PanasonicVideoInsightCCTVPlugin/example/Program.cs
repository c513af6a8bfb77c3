// Example host: does the host program's part of loading the plug-in and no more. It creates the host
// (IHostInterface of the host SDK stand-in), creates the plug-in's description, calls Initialize and
// shows the result, then Unload.
using System;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.Interface;
using PanasonicVideoInsightCCTVPlugin.PluginDescription;

class ExampleHost : IHostInterface
{
    static void Main()
    {
        var host = new ExampleHost();
        IPluginDescription plugin = new PanasonicVideoInsightPluginDescription();
        Console.WriteLine($"Plug-in {plugin.PluginName} ({plugin.PluginId})");
        try
        {
            plugin.Initialize(host);
            Console.WriteLine("Initialize: accepted");
        }
        catch (Exception e)
        {
            Console.WriteLine($"Initialize: refused ({e.GetType().Name}: {e.Message})");
        }
        Console.WriteLine("Registered: " + RegistrationDataBag.Instance.IsRegistered(nameof(PanasonicVideoInsightPluginDescription)));
        plugin.Unload();
        Console.WriteLine("Unloaded");
    }
}
