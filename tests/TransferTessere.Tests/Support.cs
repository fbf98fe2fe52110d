/*
 * Test helpers that reach Oracle databases by TNS name and run copies of built services as
 * mono-service daemons. Db's static constructor points TNS_ADMIN at the test output folder and
 * finds the solution root, which ServiceHost uses to find each service's build output. A host
 * copies that output to a temporary folder, starts it, and reads its pid from the lock file. Stop,
 * Alive and Dispose then use that pid to end the process and delete the folder. Test
 * parallelization is turned off for the whole assembly.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Priradex.Data;
using Priradex.Data.oracle;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace TransferTessere.Tests
{
    /// <summary>
    /// Reaches the databases of the stand-in through the program's own Oracle driver and the TNS
    /// names of tnsnames.ora (INET, CINEMA1, CINEMA2).
    /// </summary>
    static class Db
    {
        /// <summary>
        /// Solution root: the nearest folder above the test output folder that holds
        /// TransferTessere.sln.
        /// </summary>
        public static readonly string Root;

        static Db()
        {
            // Set before any connection opens, so the driver reads tnsnames.ora from the test
            // output folder.
            Environment.SetEnvironmentVariable("TNS_ADMIN", AppDomain.CurrentDomain.BaseDirectory);
            Root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(Root, "TransferTessere.sln"))) Root = Path.GetDirectoryName(Root.TrimEnd('/'));
        }

        static T With<T>(string tns, Func<IConnection, T> work)
        {
            IConnection con = new CConnectionOracle();
            con.Open("user=cinema;password=cinema;data source=" + tns + ";");
            // The connection is closed even when the work throws.
            try { return work(con); } finally { con.Close(); }
        }

        public static void Exec(string tns, params string[] sql)
        {
            // Statements run in order on one connection; the 0 only satisfies the generic return
            // type.
            With(tns, con => { foreach (string s in sql) con.ExecuteNonQuery(s); return 0; });
        }

        public static DataTable Query(string tns, string sql)
        {
            return With(tns, con => con.ExecuteQuery(sql));
        }

        public static long Count(string tns, string table, string where = "1 = 1")
        {
            // The where text is pasted as is; the default "1 = 1" counts every row.
            return Convert.ToInt64(Query(tns, "select count(*) as n from " + table + " where " + where).Rows[0][0]);
        }

        public static bool WaitFor(Func<bool> condition, int seconds = 30)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            // A condition that is already true returns at once; otherwise it polls every 200 ms,
            // so 30 seconds is about 150 checks.
            while (!condition())
            {
                // After the deadline it returns false without checking once more.
                if (DateTime.Now > end) return false;
                Thread.Sleep(200);
            }
            return true;
        }
    }

    /// <summary>
    /// A copy of a service's output folder, run under mono-service as the README's start line does.
    /// </summary>
    sealed class ServiceHost : IDisposable
    {
        public readonly string Name;
        public readonly string Folder;
        public int Pid;

        public ServiceHost(string part, string name)
        {
            Name = name;
            Folder = Path.Combine(Path.GetTempPath(), name + "-" + Guid.NewGuid().ToString("N"));
            string bin = Path.Combine(Db.Root, part, "src", "bin", "Debug", "net48");
            Directory.CreateDirectory(Folder);
            foreach (string file in Directory.GetFiles(bin))
            {
                // Old lock and log files are left out, so ReadPid cannot pick up a stale pid and
                // the copy's log starts empty.
                if (!file.EndsWith(".lock") && !file.EndsWith(".log")) File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)));
            }
        }

        public string Ini
        {
            // For a name such as "TransferWService" this gives "Transfer.ini" in the copied
            // folder.
            get { return Path.Combine(Folder, Name.Replace("WService", "") + ".ini"); }
        }

        public string Log
        {
            get { return Read(Path.Combine(Folder, "TransferTessere.log")); }
        }

        /// <summary>A log's text, read while its writer keeps it open; "" when there is none.</summary>
        public static string Read(string file)
        {
            if (!File.Exists(file)) return "";
            using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))) return reader.ReadToEnd();
        }

        public static bool Alive(int pid)
        {
            // In /proc/<pid>/stat the state letter follows the command name in parentheses, so ")
            // Z" marks a zombie, which counts as dead.
            return pid > 0 && Directory.Exists("/proc/" + pid) && !File.ReadAllText("/proc/" + pid + "/stat").Contains(") Z");
        }

        public void Start(params string[] environment)
        {
            var info = new ProcessStartInfo("mono-service", "-l:" + Name + ".lock -d:. " + Name + ".exe") { WorkingDirectory = Folder, UseShellExecute = false };
            // The service does not inherit the TNS_ADMIN value that Db set for this process.
            info.EnvironmentVariables.Remove("TNS_ADMIN");
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            // Arguments are read as name/value pairs, and an odd last name is ignored.
            for (int i = 0; i + 1 < environment.Length; i += 2) info.EnvironmentVariables[environment[i]] = environment[i + 1];
            // The mono-service launcher exits after it daemonizes, so the pid has to come from the
            // lock file.
            Process.Start(info).WaitForExit();
            Db.WaitFor(ReadPid, 20);
        }

        /// <summary>Takes Pid from mono-service's lock file; true when that process is alive.</summary>
        public bool ReadPid()
        {
            string lockFile = Path.Combine(Folder, Name + ".lock");
            // TryParse sets Pid to 0 when the lock text is not a number.
            return File.Exists(lockFile) && int.TryParse(File.ReadAllText(lockFile).Trim(), out Pid) && Alive(Pid);
        }

        /// <summary>SIGTERM, as the README says; true when the process has ended.</summary>
        public bool Stop()
        {
            Process.Start("kill", "-TERM " + Pid).WaitForExit();
            return Db.WaitFor(() => !Alive(Pid), 60);
        }

        public void Dispose()
        {
            // Stop is only sent to a live pid, and errors while deleting the folder are ignored.
            if (Alive(Pid)) Stop();
            try { Directory.Delete(Folder, true); } catch { }
        }
    }
}
