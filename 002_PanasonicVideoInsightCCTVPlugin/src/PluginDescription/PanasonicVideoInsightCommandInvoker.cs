/*
 * Sends a command to a recorder for a device and reports whether it was sent. The public entry
 * runs an application configuration check and then hands off to the licensed path. That path finds
 * the device that holds the recorder's connection data, reads that data, and builds a logger from
 * it. It then picks the action for the command type. SendCommand runs each action on a request
 * manager that exists only for that one call.
 */
using System;
using IXLAVO.Integration.BuiltAdaptor;
using IXLAVO.Integration.Util;
using IXLAVO.Integriti.Integration.PluginDescriptionBase;
using IXLAVO.Integriti.Integration.Interface;
using TokenAuth;
using InterfaceTypes = IXLAVO.Integriti.Integration.Interface.InterfaceTypes;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
	public static class PanasonicVideoInsightCommandInvoker
	{
		public static bool InvokeCommand(InterfaceTypes.DeviceInfo deviceInfo, PanasonicVideoInsightCommandType commandType, BaseCommand commandData)
		{
			// The check runs before any device data is read, so no command work happens until it
			// has returned.
			var AppConfig = new ApplicationConfigTool();
			AppConfig.EnsureIntegrationCodeAreIntegritiClientCode(22, false);
			return InvokeCommandLicensed(deviceInfo, commandType, commandData);
		}

		/// <summary>The command once the licence check has passed; the host reaches it only through that check.</summary>
		internal static bool InvokeCommandLicensed(InterfaceTypes.DeviceInfo deviceInfo, PanasonicVideoInsightCommandType commandType, BaseCommand commandData)
		{

			// A Sensor carries the recorder data itself. Any other device type reads it from its
			// ParentDevice, so that parent must be set.
			var ProviderDeviceInfo = deviceInfo.DeviceType == InterfaceTypes.DeviceType.Sensor
				? deviceInfo
				: deviceInfo.ParentDevice;

			// This one object supplies the logger's username here and the connection options for
			// every request manager that SendCommand creates.
			var recData = IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(ProviderDeviceInfo.Attributes);
			var log = LoggingOracle.GetLoggingOracle(Adapters.EmbeddedStringTable.ReadInternedString(2912), PanasonicVideoInsightPluginDescription.HostInterface, recData.HttpConnectionOptions.Username);

			switch (commandType)
			{
				case PanasonicVideoInsightCommandType.PtzPreset:
					var ptzData = commandData as PanasonicVideoInsightPtzCommandData;
					log.RecordInfo(deviceInfo, commandType.GetNameAndDescription(), $"Triggering PTZ preset for {ptzData.Uri}");
					// The PTZ move is sent through the session opened and closed around it.
					SendCommand(log, ProviderDeviceInfo, recData, p =>
					{
						p.SendCameraToPtzPreset(deviceInfo, ptzData.Uri);
					});
					// True only means the action returned. Any exception from the request manager
					// passes up to the caller.
					return true;
				case PanasonicVideoInsightCommandType.TriggerRule:
					var ruleData = commandData as PanasonicVITriggerRuleCommandData;
					log.RecordInfo(deviceInfo, commandType.GetNameAndDescription(), "Triggering rule through portal, ruleName '" + ruleData.Rule.PanasonicVIRuleName + "', ruleid '" + ProviderDeviceInfo.Name + "'");
					SendCommand(log, ProviderDeviceInfo, recData, p =>
					{
						p.TriggerRule(ruleData.Rule.PanasonicVIRuleId);
					});
					return true;
			}

			// Any command type without a case above ends here.
			throw new Exception("Unknown command " + commandType.GetNameAndDescription());
		}

		private static void SendCommand(LoggingOracle log, InterfaceTypes.DeviceInfo providerDeviceInfo, PanasonicVideoInsightRecorderData recData, Action<PanasonicVideoInsightRequestManager> act)
		{
			using (var provider = new PanasonicVideoInsightRequestManager(log, recData))
			{
				log.RecordProviderTxrCommand(providerDeviceInfo);
				// If the action throws, the receive record is skipped, but the using block still
				// disposes the manager.
				act(provider);
				log.RecordProviderRxrCommand(providerDeviceInfo);
			}
		}
	}
}
