using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Mono.Data.Sqlite;
using Xunit;

/// <summary>
/// Starts what the README starts, as child processes: the sample database (db/create.sh), the two stand-in
/// recording servers and the service under mono-service; stops them at the end. The database and its
/// registry value live in a folder of their own (MONO_REGISTRY_PATH), so other runs on this machine keep theirs.
/// </summary>
public sealed class ServiceFixture : IDisposable
{
    public const int ServicePort = 8090;
    static readonly string Root = Metadata("RepositoryRoot");
    readonly string _dir = Path.Combine(Path.GetTempPath(), "plugin-tests-" + Guid.NewGuid().ToString("N"));
    readonly List<Process> _processes = new List<Process>();

    /// <summary>Every line the stand-in recording servers wrote, each as "PORT line".</summary>
    public readonly ConcurrentQueue<string> ServerLog = new ConcurrentQueue<string>();

    public ServiceFixture()
    {
        foreach (var port in new[] { ServicePort, 41001, 41002 }) WaitUntilFree(port);
        Directory.CreateDirectory(_dir);
        foreach (var file in Directory.GetFiles(Path.Combine(Root, "001_InsightAPIService", "db"), "*.*").Where(f => !f.EndsWith(".db")))
            File.Copy(file, Path.Combine(_dir, Path.GetFileName(file)));
        var create = Start("bash", $"\"{_dir}/create.sh\"", _dir);
        create.WaitForExit();
        if (create.ExitCode != 0) throw new InvalidOperationException("db/create.sh failed");

        var recordingServer = Path.Combine(Root, "stubs", "RecordingServer", "bin", Metadata("Configuration"), "net48", "RecordingServer.exe");
        foreach (var (port, cameras) in new[] { (41001, "1,2"), (41002, "3,4") })
        {
            var p = Start("mono", $"\"{recordingServer}\" {port} {cameras}", _dir);
            p.OutputDataReceived += (s, e) => { if (e.Data != null) ServerLog.Enqueue(port + " " + e.Data); };
            p.BeginOutputReadLine();
            if (WaitForLog(port, "listening on") == null) throw new InvalidOperationException("No stand-in recording server on " + port);
        }

        var service = Start("mono-service", $"--no-daemon -l:\"{_dir}/service.lock\" InsightAPIService.exe",
            Path.Combine(Root, "001_InsightAPIService", "src", "bin", Metadata("Configuration"), "net48"));
        service.BeginOutputReadLine();
        using (var client = new HttpClient())
            if (!SpinWait.SpinUntil(() => !service.HasExited && Answers(client), 30000))
                throw new InvalidOperationException("The service did not start on " + ServicePort);
    }

    /// <summary>The first line the stand-in server on port logged that contains every text (waits up to 10 s); null if none.</summary>
    public string WaitForLog(int port, params string[] texts)
    {
        string found = null;
        SpinWait.SpinUntil(() => (found = ServerLog.FirstOrDefault(l => l.StartsWith(port + " ") && texts.All(l.Contains))) != null, 10000);
        return found;
    }

    /// <summary>Adds a row to the sample database's system log, as a recording server does.</summary>
    public void AddSystemLog(int serverId, int cameraId, int logType, string message, DateTime time)
    {
        using (var db = new SqliteConnection($"Data Source={_dir}/insight.db;Version=3;"))
        using (var insert = new SqliteCommand("INSERT INTO System_Log (SystemLogID, ServerID, CameraID, ErrorCount, LogTime, ApplicationID, LogType, Component, Line, LogMsg) " +
            "SELECT MAX(SystemLogID) + 1, @server, @camera, 0, @time, 1, @type, 'Test', 0, @message FROM System_Log", db))
        {
            db.Open();
            insert.Parameters.AddWithValue("@server", serverId);
            insert.Parameters.AddWithValue("@camera", cameraId);
            insert.Parameters.AddWithValue("@time", time.ToString("yyyy-MM-dd HH:mm:ss"));
            insert.Parameters.AddWithValue("@type", logType);
            insert.Parameters.AddWithValue("@message", message);
            insert.ExecuteNonQuery();
        }
    }

    static string Metadata(string key) =>
        typeof(ServiceFixture).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().Single(a => a.Key == key).Value;

    Process Start(string file, string arguments, string directory)
    {
        var start = new ProcessStartInfo(file, arguments) { WorkingDirectory = directory, UseShellExecute = false, RedirectStandardOutput = true };
        start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(_dir, "registry");
        var p = Process.Start(start);
        _processes.Add(p);
        return p;
    }

    static bool Answers(HttpClient client)
    {
        try { return client.GetAsync($"http://127.0.0.1:{ServicePort}/api/v1/test").Result.IsSuccessStatusCode; }
        catch (AggregateException) { Thread.Sleep(200); return false; }
    }

    /// <summary>Other runs on this machine may hold the ports for a while.</summary>
    static void WaitUntilFree(int port)
    {
        SpinWait.SpinUntil(() =>
        {
            try { var l = new TcpListener(System.Net.IPAddress.Loopback, port); l.Start(); l.Stop(); return true; }
            catch (SocketException) { Thread.Sleep(1000); return false; }
        }, TimeSpan.FromMinutes(5));
    }

    public void Dispose()
    {
        foreach (var p in _processes.Where(p => !p.HasExited)) { p.Kill(); p.WaitForExit(); }
        Directory.Delete(_dir, true);
    }
}

[CollectionDefinition("Service")]
public class ServiceCollection : ICollectionFixture<ServiceFixture> { }
