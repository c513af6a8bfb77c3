/*
 * Keeps one long-lived connection per recorder device in static maps keyed by device Guid, and
 * runs two background polling threads for each active connection. One thread reports camera states
 * to the host, and the other turns recorder system logs into queued events.
 * BeginPersistedConnection builds the connection details, registers them as active and tries to
 * activate them; a failed activation moves them to the idle map. A shared timer retries idle
 * connections and moves any that succeed back to active, while StopPersistedConnection drops a
 * device from both maps and deactivates it. The monitor threads share the details object, and its
 * IsActive flag and thread fields decide when their loops end.
 */
using IXLAVO.Integration.Util;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace PanasonicVideoInsightCCTVPlugin.PluginDescription
{
	/// <summary>
	/// Holds only static state, so every device shares the maps, the lock and the timer below.
	/// </summary>
	public class PanasonicVideoInsightPersistedConnection
	{
		/// <summary>
		/// Per-device state shared between the code that activates or idles a connection and its
		/// two monitor threads; Id, DeviceInfo and Logger come from the ConnectionDetails base.
		/// </summary>
		public class PanasonicVideoInsightConnectionDetails : ConnectionDetails
		{
			private PanasonicVideoInsightRecorderData _recordingDevice;
			private PanasonicVideoInsightRequestManager _requestManager;
			private Thread _cameraStatusMonitorThread;
			private Thread _eventMonitorThread;
			private bool _isActive;
			private object _deviceStateMapLock = new object();
			/// <summary>
			/// Holds the last state reported for each camera, keyed by the camera's Index. It is
			/// seeded with Online at activation and then compared, so that only changes reach the
			/// host.
			/// </summary>
			private Dictionary<long, IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState> _deviceStateMap = new Dictionary<long, IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState>();
			/// <summary>
			/// Acts as the cursor for log polling: logs are requested from this time on. It starts
			/// at the moment these details are created, so entries stamped earlier end the loop in
			/// FetchSystemLogs.
			/// </summary>
			private DateTimeOffset _lastLogTime = DateTimeOffset.Now;
			/// <summary>
			/// Holds the ids of reported logs whose time equals LastLogTime; it stays empty until a
			/// batch yields a newest log.
			/// </summary>
			private IEnumerable<long> _logsAtLatestTime = Enumerable.Empty<long>();
			public PanasonicVideoInsightRecorderData RecorderData
			{
				get { return _recordingDevice; }
				set { _recordingDevice = value; }
			}
			public PanasonicVideoInsightRequestManager RequestManager
			{
				get { return _requestManager; }
				set { _requestManager = value; }
			}
			public Thread CameraStatusMonitorThread
			{
				get { return _cameraStatusMonitorThread; }
				set { _cameraStatusMonitorThread = value; }
			}
			public Thread EventMonitorThread
			{
				get { return _eventMonitorThread; }
				set { _eventMonitorThread = value; }
			}
			public bool IsActive
			{
				get { return _isActive; }
				set { _isActive = value; }
			}
			public object DeviceStateMapLock
			{
				get { return _deviceStateMapLock; }
				set { _deviceStateMapLock = value; }
			}
			public Dictionary<long, IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState> DeviceStateMap
			{
				get { return _deviceStateMap; }
				set { _deviceStateMap = value; }
			}
			public DateTimeOffset LastLogTime
			{
				get { return _lastLogTime; }
				set { _lastLogTime = value; }
			}
			public IEnumerable<long> LogsAtLatestTime
			{
				get { return _logsAtLatestTime; }
				set { _logsAtLatestTime = value; }
			}
		}

		/// <summary>
		/// Lists the devices whose connection is registered as active. Writes happen under
		/// idleConnectionsLocker, while the ContainsKey and TryGetValue checks in this class read
		/// it without that lock.
		/// </summary>
		public static readonly Dictionary<Guid, PanasonicVideoInsightConnectionDetails> s_activePersistedConnections = new Dictionary<Guid, PanasonicVideoInsightConnectionDetails>();
		/// <summary>
		/// Lists the devices whose activation failed; they wait here for the timer to retry them.
		/// </summary>
		private static readonly Dictionary<Guid, PanasonicVideoInsightConnectionDetails> s_idleConnections = new Dictionary<Guid, PanasonicVideoInsightConnectionDetails>();
		private static readonly object idleConnectionsLocker = new object();
		/// <summary>
		/// Fires once, 60000 ms after the class is first used, then not again until a connection
		/// goes idle. From then on it fires 10000 ms after the latest idle transition and every
		/// 60000 ms after that.
		/// </summary>
		private static readonly Timer s_idleClearTimer = new Timer(IdleClearTimerTick, null, 60000, Timeout.Infinite);

		private static IXLAVO.Integriti.Integration.Interface.IHostInterface Host => PanasonicVideoInsightPluginDescription.HostInterface;

		/// <summary>
		/// Returns true when the device is in either map, so an idle connection waiting for a retry
		/// still counts as enabled.
		/// </summary>
		public static bool PersistedConnectionEnabled(Guid deviceId)
		{
			if (s_activePersistedConnections.ContainsKey(deviceId))
			{
				return true;
			}

			return s_idleConnections.ContainsKey(deviceId);
		}

		public static void BeginPersistedConnection(IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo deviceInfo)
		{
			// A device that is already active is left as it is, so it never gets a second set of
			// monitor threads.
			if (s_activePersistedConnections.ContainsKey(deviceInfo.Id))
			{
				return;
			}

			PanasonicVideoInsightConnectionDetails idleConnectionDetails = ToIdleConnectionDetails(deviceInfo);
			// The connection is registered as active before the ping, so the idle overload can
			// find it and move it to the idle map when the ping fails. Both maps are written
			// under idleConnectionsLocker, as the timer thread writes them too.
			lock (idleConnectionsLocker)
				s_activePersistedConnections[idleConnectionDetails.Id] = idleConnectionDetails;

			if (!PingAndActivatePersistedConnection(idleConnectionDetails))
			{
				// Passing false skips the warning log; this call still moves the details from
				// active to idle and reschedules the retry timer.
				MakePersistedConnectionIdle(idleConnectionDetails, false);
			}
		}

		/// <summary>
		/// Builds fresh details without connecting. Recorder settings come from the device's
		/// serialized Attributes, and each camera is indexed by its ExternalId parsed as a long. A
		/// camera whose ExternalId is not a number makes long.Parse throw here, before
		/// PingAndActivatePersistedConnection and outside its catch.
		/// </summary>
		private static PanasonicVideoInsightConnectionDetails ToIdleConnectionDetails(IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo deviceInfo)
		{
			PanasonicVideoInsightRecorderData panasonicVideoInsightRecorderData = IXLAVO.Integriti.Integration.Interface.IntegrationSerializeHelper.DeserializeItem<PanasonicVideoInsightRecorderData>(deviceInfo.Attributes);
			foreach (IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo camera in deviceInfo.GetAdvancedCameraListForMonitoring())
				panasonicVideoInsightRecorderData.AllAdvancedCamerasByIdMap[long.Parse(camera.ExternalId)] = camera;
			LoggingOracle loggingOracle = LoggingOracle.GetLoggingOracle("PANASONIC_VIDEO_INSIGHT_CCTV_PLUGIN", Host, $"ConnectionDetails for device {deviceInfo.Id}");
			PanasonicVideoInsightConnectionDetails panasonicVideoInsightConnectionDetails = new PanasonicVideoInsightConnectionDetails();
			panasonicVideoInsightConnectionDetails.RecorderData = panasonicVideoInsightRecorderData;
			panasonicVideoInsightConnectionDetails.Id = deviceInfo.Id;
			panasonicVideoInsightConnectionDetails.DeviceInfo = deviceInfo;
			panasonicVideoInsightConnectionDetails.Logger = loggingOracle;
			return panasonicVideoInsightConnectionDetails;
		}

		/// <summary>
		/// Activation runs three steps in order: create the request manager (which also sets
		/// IsActive), start the event thread, start the camera thread. The result is true only when
		/// none of them throws; any exception is logged and yields false, and the steps that
		/// already ran stay in place until the caller idles the connection.
		/// </summary>
		private static bool PingAndActivatePersistedConnection(PanasonicVideoInsightConnectionDetails idleConnectionDetails)
		{
			bool result = false;
			try
			{
				CreateRequestManager(idleConnectionDetails);
				StartEventMonitoring(idleConnectionDetails);
				StartCameraStatusMonitoring(idleConnectionDetails);
				result = true;
				idleConnectionDetails.Logger.LogInformation(idleConnectionDetails.DeviceInfo, "Successfully connected to Panasonic VideoInsight server");
			}
			catch (Exception ex)
			{
				idleConnectionDetails.Logger.LogError(idleConnectionDetails.DeviceInfo, "Failed to connect to Panasonic VideoInsight server", ex);
			}
			return result;
		}

		private static void CreateRequestManager(PanasonicVideoInsightConnectionDetails idleConnectionDetails)
		{
			idleConnectionDetails.RequestManager = new PanasonicVideoInsightRequestManager(idleConnectionDetails.Logger, idleConnectionDetails.RecorderData);
			// IsActive must be true before the threads start, because both loops test it and would
			// exit at once otherwise.
			idleConnectionDetails.IsActive = true;
			idleConnectionDetails.Logger.LogInformation(idleConnectionDetails.DeviceInfo, "Created request manager");
		}

		private static void StartEventMonitoring(PanasonicVideoInsightConnectionDetails persistedConnectionDetails)
		{
			// The thread is marked as a background thread, so it does not keep the process alive
			// at shutdown.
			persistedConnectionDetails.EventMonitorThread = new Thread(EventMonitorThread)
			{
				IsBackground = true
			};
			persistedConnectionDetails.EventMonitorThread.Start(persistedConnectionDetails);
			persistedConnectionDetails.Logger.LogInformation(persistedConnectionDetails.DeviceInfo, "Started event monitoring");
		}

		private static void StartCameraStatusMonitoring(PanasonicVideoInsightConnectionDetails persistedConnectionDetails)
		{
			List<IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo> cameras = persistedConnectionDetails?.DeviceInfo?.GetAdvancedCameraListForMonitoring();
			// With no cameras to monitor, no state is seeded and no camera thread starts; event
			// monitoring still runs.
			if (cameras == null || !cameras.Any())
			{
				return;
			}
			// Each camera is marked Online, both in the map and to the host, before polling
			// begins. This gives UpdateCameraStatuses an existing entry to compare against for
			// these cameras.
			foreach (IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo item in persistedConnectionDetails.DeviceInfo.GetAdvancedCameraListForMonitoring())
			{
				IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState deviceState = IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState.Online;
				lock (persistedConnectionDetails.DeviceStateMapLock)
				{
					persistedConnectionDetails.DeviceStateMap[item.Index] = deviceState;
				}
				persistedConnectionDetails.Logger.UpdateDeviceState(item, persistedConnectionDetails.DeviceInfo, deviceState, "Updated initial device status");
			}
			persistedConnectionDetails.CameraStatusMonitorThread = new Thread(CameraStatusMonitorThread)
			{
				IsBackground = true
			};
			persistedConnectionDetails.CameraStatusMonitorThread.Start(persistedConnectionDetails);
			persistedConnectionDetails.Logger.LogInformation(persistedConnectionDetails.DeviceInfo, "Started camera status monitoring");
		}

		/// <summary>
		/// Handles idle, active and unknown devices. An idle entry is simply dropped, an active one
		/// is deactivated and then removed, and nothing is logged when the device is in neither
		/// map.
		/// </summary>
		public static void StopPersistedConnection(Guid deviceId)
		{
			PanasonicVideoInsightConnectionDetails idleValue = null;
			lock (idleConnectionsLocker)
			{
				if (s_idleConnections.TryGetValue(deviceId, out idleValue))
				{
					s_idleConnections.Remove(deviceId);
				}
			}
			if (s_activePersistedConnections.TryGetValue(deviceId, out var value))
			{
				// The one-argument overload is used so the connection is not moved into the idle
				// map, where the timer would retry it.
				MakePersistedConnectionIdle(value);
				lock (idleConnectionsLocker)
					s_activePersistedConnections.Remove(deviceId);
			}
			PanasonicVideoInsightConnectionDetails panasonicVideoInsightConnectionDetails = value ?? idleValue;
			panasonicVideoInsightConnectionDetails?.Logger?.LogInformation(panasonicVideoInsightConnectionDetails.DeviceInfo, "Connection was stopped");
		}

		/// <summary>
		/// Clearing IsActive ends both monitor loops once they finish their current sleep, unless a
		/// reactivation came first; then its new threads replace them. The threads are not joined.
		/// </summary>
		private static void MakePersistedConnectionIdle(PanasonicVideoInsightConnectionDetails persistedConnectionDetails)
		{
			persistedConnectionDetails.IsActive = false;
			PanasonicVideoInsightRequestManager requestManager = persistedConnectionDetails.RequestManager;
			if (requestManager != null)
			{
				requestManager.Dispose();
			}
		}

		/// <summary>
		/// Deactivates the connection. If it is still in the active map, it is also moved to the
		/// idle map and the retry timer is restarted, so the first retry comes 10 seconds later;
		/// otherwise it is only deactivated.
		/// </summary>
		private static void MakePersistedConnectionIdle(PanasonicVideoInsightConnectionDetails persistedConnectionDetails, bool connectionCausedError)
		{
			MakePersistedConnectionIdle(persistedConnectionDetails);
			if (connectionCausedError)
			{
				persistedConnectionDetails.Logger.LogWarning(persistedConnectionDetails.DeviceInfo, "Stopping connection because an error was encountered and reconnection was unsuccessful.");
			}
			if (s_activePersistedConnections.ContainsKey(persistedConnectionDetails.Id))
			{
				lock (idleConnectionsLocker)
				{
					s_activePersistedConnections.Remove(persistedConnectionDetails.Id);
					s_idleConnections[persistedConnectionDetails.Id] = persistedConnectionDetails;
				}
				s_idleClearTimer.Change(10000, 60000);
			}
		}

		/// <summary>
		/// Runs on a timer thread and holds idleConnectionsLocker for the whole pass, retries
		/// included, so Begin and Stop wait on that lock while retries run.
		/// </summary>
		private static void IdleClearTimerTick(object _)
		{
			lock (idleConnectionsLocker)
			{
				// The values are copied to a list first, because a successful retry removes
				// entries from the map during the loop.
				foreach (PanasonicVideoInsightConnectionDetails item in s_idleConnections.Values.ToList())
				{
					try
					{
						// If a retry succeeds, IsActive is set and fresh monitor threads are
						// started. Threads from an earlier activation exit once they see that
						// they have been replaced.
						if (PingAndActivatePersistedConnection(item))
						{
							s_idleConnections.Remove(item.Id);
							s_activePersistedConnections[item.Id] = item;
							item.Logger.LogInformation(item.DeviceInfo, "Connection has been reactivated.");
						}
						else
						{
							// A failed retry leaves the item in the idle map. This call disposes
							// the request manager it just created and clears IsActive, so any
							// thread started before the failure stops.
							MakePersistedConnectionIdle(item);
						}
					}
					catch
					{
					}
				}
			}
		}

		/// <summary>
		/// Polls camera states every 30 seconds after a 500 ms start delay; after an exception it
		/// logs and waits 60 seconds before the next attempt. The loop condition is checked only
		/// between sleeps, so a loop can run for up to one more sleep after deactivation.
		/// </summary>
		private static void CameraStatusMonitorThread(object pvicConnectionDetailsAsObject)
		{
			LoggingOracle logger = LoggingOracle.GetLoggingOracle("PANASONIC_VIDEO_INSIGHT_CCTV_PLUGIN", Host);
			logger.LogInformation(LoggingOracle.DebugLevels.Verbose, "Started camera status monitoring thread.");
			if (!(pvicConnectionDetailsAsObject is PanasonicVideoInsightConnectionDetails panasonicVideoInsightConnectionDetails))
			{
				logger.LogError("Camera status monitor thread started without connection details");
				return;
			}
			Thread.Sleep(TimeSpan.FromMilliseconds(500.0));
			// A thread that a later activation has replaced ends as well.
			while (panasonicVideoInsightConnectionDetails.IsActive && panasonicVideoInsightConnectionDetails.CameraStatusMonitorThread == Thread.CurrentThread)
			{
				try
				{
					UpdateCameraStatuses(panasonicVideoInsightConnectionDetails);
					Thread.Sleep(TimeSpan.FromSeconds(30.0));
				}
				catch (Exception exception)
				{
					panasonicVideoInsightConnectionDetails.Logger.LogError(string.Format("{0}: An exception occurred while fetching camera statuses from the web service for {1}", "PANASONIC_VIDEO_INSIGHT_CCTV_PLUGIN", panasonicVideoInsightConnectionDetails.DeviceInfo.ExternalId), exception);
					Thread.Sleep(TimeSpan.FromSeconds(60.0));
				}
			}
		}

		/// <summary>
		/// Matches each monitored camera with the status whose CameraId, as text, equals its
		/// ExternalId; cameras with no matching status keep their last state. A null or empty
		/// status list, including when there is no request manager, changes nothing.
		/// </summary>
		private static void UpdateCameraStatuses(PanasonicVideoInsightConnectionDetails persistedConnectionDetails)
		{
			List<CameraStatus> cameraStatuses = persistedConnectionDetails?.RequestManager?.GetStatusForCameras();
			if (cameraStatuses == null || !cameraStatuses.Any())
			{
				return;
			}

			foreach (IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceInfo item in persistedConnectionDetails.DeviceInfo.GetAdvancedCameraListForMonitoring())
			{
				CameraStatus cameraStatus = cameraStatuses.FirstOrDefault((CameraStatus status) => status.CameraId.ToString().Equals(item.ExternalId));
				if (cameraStatus == null)
				{
					continue;
				}
				// Recording, or not receiving video, maps to Standby; receiving video without
				// recording maps to Error. For example, IsWritingVideo false and IsReceivingVideo
				// true gives Error with "Camera is connected but not recording", while both false
				// give Standby with "Camera is not connected".
				IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState deviceState = ((cameraStatus.IsWritingVideo || !cameraStatus.IsReceivingVideo) ? IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState.Standby : IXLAVO.Integriti.Integration.Interface.InterfaceTypes.DeviceState.Error);
				// The host is told only when the new state differs from the stored one, so a
				// steady camera produces no repeated updates.
				if (persistedConnectionDetails.DeviceStateMap[item.Index] != deviceState)
				{
					lock (persistedConnectionDetails.DeviceStateMapLock)
					{
						persistedConnectionDetails.DeviceStateMap[item.Index] = deviceState;
					}
					persistedConnectionDetails.Logger.UpdateDeviceState(item, persistedConnectionDetails.DeviceInfo, deviceState, cameraStatus.IsWritingVideo ? "Camera is recording" : ("Camera is " + (cameraStatus.IsReceivingVideo ? "connected but not recording" : "not connected")));
				}
			}
		}

		/// <summary>
		/// Polls system logs at the recorder's lookup frequency, in seconds. After an exception it
		/// waits at least 30 seconds, so a frequency of 5 gives a 30 second wait and a frequency of
		/// 45 gives 45.
		/// </summary>
		private static void EventMonitorThread(object pvicConnectionDetailsAsObject)
		{
			LoggingOracle logger = LoggingOracle.GetLoggingOracle("PANASONIC_VIDEO_INSIGHT_CCTV_PLUGIN", Host);
			logger.LogInformation(LoggingOracle.DebugLevels.Verbose, "Started event monitoring thread.");
			if (!(pvicConnectionDetailsAsObject is PanasonicVideoInsightConnectionDetails panasonicVideoInsightConnectionDetails))
			{
				logger.LogError("Event monitor thread started without connection details");
				return;
			}
			// A thread that a later activation has replaced ends as well.
			while (panasonicVideoInsightConnectionDetails.IsActive && panasonicVideoInsightConnectionDetails.EventMonitorThread == Thread.CurrentThread)
			{
				try
				{
					FetchSystemLogs(panasonicVideoInsightConnectionDetails);
					Thread.Sleep(TimeSpan.FromSeconds(panasonicVideoInsightConnectionDetails.RecorderData.GetLogLookupFrequency()));
				}
				catch (Exception exception)
				{
					panasonicVideoInsightConnectionDetails.Logger.LogError(string.Format("{0}: An exception occurred while fetching logs from the web service for {1}", "PANASONIC_VIDEO_INSIGHT_CCTV_PLUGIN", panasonicVideoInsightConnectionDetails.DeviceInfo.ExternalId), exception);
					Thread.Sleep(TimeSpan.FromSeconds(Math.Max(30, panasonicVideoInsightConnectionDetails.RecorderData.GetLogLookupFrequency())));
				}
			}
		}

		/// <summary>
		/// Fetches logs since LastLogTime and queues one event per new log. It then moves the
		/// cursor to the newest parsed log time and records the ids at that time.
		/// </summary>
		private static void FetchSystemLogs(PanasonicVideoInsightConnectionDetails persistedConnectionDetails)
		{
			List<SystemLog> logs = persistedConnectionDetails?.RequestManager?.GetSystemLogs(persistedConnectionDetails.LastLogTime);
			if (logs == null || !logs.Any())
			{
				return;
			}
			// Tracks the running maximum time. LastLogTime itself stays fixed during the loop, so
			// every entry is compared with the cursor the batch was requested with.
			DateTimeOffset lastLogTime = persistedConnectionDetails.LastLogTime;
			SystemLog newestLog = null;
			foreach (SystemLog item in logs)
			{
				DateTimeOffset logTime;
				// A log already reported at the previous latest timestamp is skipped, as logs of one
				// time come in no set order. The loop stops at the first unparseable time;
				// everything after that entry in the batch is dropped for this round.
				if (persistedConnectionDetails.LogsAtLatestTime.Contains(item.LogID))
				{
					continue;
				}
				if (!DateTimeOffset.TryParse(item.LogTime, out logTime))
				{
					break;
				}
				if (logTime < persistedConnectionDetails.LastLogTime)
				{
					break;
				}
				// Because the test is >=, a tie goes to the later entry in the batch. That entry's
				// LogTime string then decides which logs count as being at the latest time.
				if (logTime >= lastLogTime)
				{
					lastLogTime = logTime;
					newestLog = item;
				}
				// A LogType outside the EventType enum is mapped to Unknown for the transition.
				// The type name passed to QueueEvent still casts the raw number, and an undefined
				// value formats as the number itself.
				EventType eventType = Enum.IsDefined(typeof(EventType), item.LogType) ? (EventType)item.LogType : EventType.Unknown;
				IXLAVO.Integriti.Integration.Interface.Transitions transition = IXLAVO.Integriti.Integration.Interface.InterfaceFactory.GetEventType(eventType, IXLAVO.Integriti.Integration.Interface.Transitions.Unknown, null);
				// A CameraID that is not in the map leaves camera null, and the event is queued
				// without a camera.
				persistedConnectionDetails.RecorderData.AllAdvancedCamerasByIdMap.TryGetValue(item.CameraID, out var camera);
				persistedConnectionDetails.Logger.QueueEvent(camera, persistedConnectionDetails.DeviceInfo, item.Message, ((EventType)item.LogType).ToString(), transition, logTime);
			}
			// The cursor stays where it was when no entry was processed, because the running
			// maximum starts at it.
			persistedConnectionDetails.LastLogTime = lastLogTime;
			// Example: a batch with ids 7 and 8 at time T and id 9 at a later T2 moves the cursor
			// to T2 and keeps {9}. The next request from T2 returns 9 again, which is skipped,
			// while a new id 10 at T2 is reported. Matching uses exact LogTime strings, not parsed
			// times. Without a newest log, the previous id set is kept.
			if (newestLog != null)
			{
				// This keeps the ids of every log sharing the newest timestamp. GetSystemLogs is
				// called with that same time next round, and these ids let the loop stop before
				// reporting them again. The query is lazy, so it runs against this batch each time
				// it is enumerated.
				persistedConnectionDetails.LogsAtLatestTime = logs.Where((SystemLog log) => log.LogTime == newestLog.LogTime).Select((SystemLog log) => log.LogID);
			}
		}
	}
}
