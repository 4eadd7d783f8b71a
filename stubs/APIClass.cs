// Stand-in for the GarlaRex COM component (ProgId GarlaRex.API): the members that the programs
// call, done with the framework, Mono.Data.Sqlite and /proc. It has no windows and no COM: events
// reach advised sinks by member name, the way an IDispatch source calls them.
namespace BelraLio
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;
    using Mono.Data.Sqlite;

    [ProgId("GarlaRex.API")]
    public class APIClass : API, IConnectionPointContainer
    {
        static readonly Guid EventsIID = new Guid("64CB4A00-B286-441F-82CB-E988983D171C");

        // Task queues, SQLite connections and string tables, by handle; handle 0 is never given.
        readonly List<object> objects = new List<object> { null };
        readonly ConnectionPoint events = new ConnectionPoint();

        public event _IAPIEvents_onRunEventHandler onRun;

        int AddHandle(object item)
        {
            lock (objects) { objects.Add(item); return objects.Count - 1; }
        }

        object Get(int handle)
        {
            lock (objects) return objects[handle];
        }

        public void SetConsoleTitle(string Title)
        {
            Console.Title = Title;
        }

        public void SetCPUCoreAffinity(string CoreAffinity)
        {
            Process self = Process.GetCurrentProcess();
            if (CoreAffinity.StartsWith("PRIORITY_HIGH"))
            {
                // Only root may raise a process's priority here; others keep the one they have.
                try { self.PriorityClass = ProcessPriorityClass.High; }
                catch (Win32Exception) { }
            }
            else
            {
                // Linux keeps the mask per thread (new threads take their creator's): set it on each.
                ulong mask = ulong.Parse(CoreAffinity);
                foreach (string thread in Directory.GetDirectories("/proc/self/task"))
                    sched_setaffinity(int.Parse(Path.GetFileName(thread)), (IntPtr)sizeof(ulong), ref mask);
            }
        }

        [DllImport("libc")]
        static extern int sched_setaffinity(int pid, IntPtr cpusetsize, ref ulong mask);

        /// <summary>Starts nbWorkerThread background workers on a new queue; returns its handle.</summary>
        [IndexerName("CreateTaskQueueObject")]
        public int this[int nbWorkerThread]
        {
            get
            {
                var queue = new BlockingCollection<int>();
                for (int i = 0; i < nbWorkerThread; i++)
                {
                    new Thread(() =>
                    {
                        while (true)
                        {
                            int storage = queue.Take();
                            if (RaiseOnRun(storage) != 0) queue.Add(storage);
                        }
                    }) { IsBackground = true }.Start();
                }
                return AddHandle(queue);
            }
        }

        /// <summary>Queues a task; returns the number of tasks waiting.</summary>
        public int get_AddTask(int hTaskQueueObject, int task_localstorage)
        {
            var queue = (BlockingCollection<int>)Get(hTaskQueueObject);
            queue.Add(task_localstorage);
            return queue.Count;
        }

        /// <summary>Non-zero when the onRun handler or any sink asks for the task to run again.</summary>
        int RaiseOnRun(int storage)
        {
            int result = 0;
            _IAPIEvents_onRunEventHandler handlers = onRun;
            if (handlers != null)
                foreach (_IAPIEvents_onRunEventHandler handler in handlers.GetInvocationList())
                    result |= handler(storage);
            foreach (object sinkResult in events.Notify("onRun", storage))
                result |= (int)sinkResult;
            return result;
        }

        /// <summary>Reads console lines: an empty one prints the sinks' help, a number raises onAppEvent.</summary>
        public void AppRegister(string regString = "")
        {
            new Thread(() =>
            {
                string line;
                while ((line = Console.ReadLine()) != null)
                {
                    int eventID;
                    if (line.Trim().Length == 0)
                        foreach (object help in events.Notify("AppEventHelp"))
                            Console.WriteLine(help);
                    else if (int.TryParse(line.Trim(), out eventID))
                        events.Notify("onAppEvent", eventID);
                }
            }) { IsBackground = true }.Start();
        }

        public void Echo(string strMessage)
        {
            Console.WriteLine(strMessage);
        }

        public int GetCurrentPooledThreadId
        {
            get { return Thread.CurrentThread.ManagedThreadId; }
        }

        public int GetCurrentProcessId
        {
            get { return Process.GetCurrentProcess().Id; }
        }

        /// <summary>Own process id: memory in bytes; -4: threads; -7: open handles; 7: memory in KBytes.</summary>
        public int get_ProbeMemoryStatus(int InfoType)
        {
            Process self = Process.GetCurrentProcess();
            if (InfoType == self.Id) return (int)self.WorkingSet64;
            if (InfoType == -4) return Directory.GetDirectories("/proc/self/task").Length;
            if (InfoType == -7) return Directory.GetFileSystemEntries("/proc/self/fd").Length;
            if (InfoType == 7) return (int)(self.WorkingSet64 / 1024);
            return 0;
        }

        public int ProbeMemoryStatus(int InfoType)
        {
            return get_ProbeMemoryStatus(InfoType);
        }

        public void Terminate(int ProcessID)
        {
            Process.GetProcessById(ProcessID).Kill();
        }

        /// <summary>
        /// Starts a watchdog that runs the command line (this program's own when none is given)
        /// once this process has died; returns the watchdog's process id.
        /// </summary>
        public int get_AppAutoRestart(string commandLine = "")
        {
            if (commandLine.Length == 0)
                commandLine = string.Join(" ", File.ReadAllText("/proc/self/cmdline").TrimEnd('\0').Split('\0')
                    .Select(arg => "'" + arg.Replace("'", "'\\''") + "'"));
            var watchdog = new ProcessStartInfo("/bin/sh",
                "-c \"while kill -0 $WATCHED_PID 2>/dev/null; do sleep 1; done; eval exec $RESTART_COMMAND\"");
            watchdog.UseShellExecute = false;
            watchdog.EnvironmentVariables["WATCHED_PID"] = GetCurrentProcessId.ToString();
            watchdog.EnvironmentVariables["RESTART_COMMAND"] = commandLine;
            return Process.Start(watchdog).Id;
        }

        public void Sleep(int milliSeconds)
        {
            Thread.Sleep(milliSeconds);
        }

        /// <summary>
        /// Encrypts in place, keyed by the password: each printable byte is shifted within the
        /// printable range by the password's character at its position.
        /// </summary>
        public void EncryptString(int stringData, int stringDataSize, string Password = "P@SSPORT_2324")
        {
            IntPtr address = FullAddress(stringData);
            var data = new byte[stringDataSize];
            Marshal.Copy(address, data, 0, stringDataSize);
            for (int i = 0; i < data.Length; i++)
                if (data[i] >= 32 && data[i] < 127)
                    data[i] = (byte)(32 + (data[i] - 32 + Password[i % Password.Length]) % 95);
            Marshal.Copy(data, 0, address, stringDataSize);
        }

        /// <summary>
        /// A 32-bit address as it is; in a 64-bit process, the upper half is taken from the
        /// writable mapping in /proc/self/maps that holds the lower half.
        /// </summary>
        static IntPtr FullAddress(int lowerHalf)
        {
            if (IntPtr.Size == 4) return (IntPtr)lowerHalf;
            foreach (string mapping in File.ReadAllLines("/proc/self/maps"))
            {
                string[] fields = mapping.Split(' ');
                if (fields[1][1] != 'w') continue;
                string[] range = fields[0].Split('-');
                long start = long.Parse(range[0], NumberStyles.HexNumber);
                long end = long.Parse(range[1], NumberStyles.HexNumber);
                for (long upperHalf = start >> 32; upperHalf <= (end - 1) >> 32; upperHalf++)
                {
                    long address = (upperHalf << 32) | (uint)lowerHalf;
                    if (address >= start && address < end) return (IntPtr)address;
                }
            }
            throw new ArgumentException("No writable mapping holds this address", "stringData");
        }

        /// <summary>The stand-in has no windows.</summary>
        public void SetWindowText(int hWnd, string text)
        {
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid != EventsIID) throw new COMException("No such connection point", unchecked((int)0x80040200));
            ppCP = events;
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotSupportedException();
        }

        // CSVToSQLite's late-bound calls.

        /// <summary>Console stand-in of the open dialog: an empty line or end of input cancels with "".</summary>
        public string GetOpenDlgFileName(string filter, string title, int flags)
        {
            Console.Write(title + " " + filter + ": ");
            return Console.ReadLine() ?? "";
        }

        public void PopupMsgBox(string text, int type)
        {
            Console.WriteLine(text);
        }

        /// <summary>There is no window to center.</summary>
        public void CenterWindow(int hWnd)
        {
        }

        /// <summary>1-based position of find in text, 0 when absent.</summary>
        public int FindString(string text, string find)
        {
            return text.IndexOf(find, StringComparison.Ordinal) + 1;
        }

        public int CreateSQLiteDBObject(string fileName)
        {
            var connection = new SqliteConnection("Data Source=" + fileName);
            connection.Open();
            return AddHandle(connection);
        }

        /// <summary>Runs all statements of the call in one transaction, committed before it returns.</summary>
        public int SQLite_execDML(int hSQLite, string sql)
        {
            var connection = (SqliteConnection)Get(hSQLite);
            using (SqliteTransaction transaction = connection.BeginTransaction())
            using (SqliteCommand command = connection.CreateCommand())
            {
                command.Transaction = transaction;
                command.CommandText = sql;
                int rows = command.ExecuteNonQuery();
                transaction.Commit();
                return rows;
            }
        }

        /// <summary>SQLite_execDML commits before it returns, so nothing is left pending.</summary>
        public void SetSQLiteDBObjectCommitTimeout(int hSQLite, int timeout)
        {
        }

        public void DestroySQLiteDBObject(int hSQLite)
        {
            ((SqliteConnection)Get(hSQLite)).Dispose();
            lock (objects) objects[hSQLite] = null;
        }

        public int MallocStringTable(int nbStringItem)
        {
            return AddHandle(Enumerable.Repeat("", nbStringItem).ToArray());
        }

        /// <summary>An index outside the table changes nothing.</summary>
        public void ReplaceStringTableItemAt(int hStringTable, string item, int index)
        {
            var table = (string[])Get(hStringTable);
            if (index >= 0 && index < table.Length) table[index] = item;
        }

        public int GetStringTableItemCount(int hStringTable)
        {
            return ((string[])Get(hStringTable)).Length;
        }

        /// <summary>INSERT INTO table VALUES('a','b'); as text that the caller batches, quotes doubled.</summary>
        public string SQLite_buildInsertCommand(string table, int hStringTable)
        {
            var values = ((string[])Get(hStringTable)).Select(value => "'" + value.Replace("'", "''") + "'");
            return "INSERT INTO " + table + " VALUES(" + string.Join(",", values) + ");";
        }

        /// <summary>Nothing to free in managed memory.</summary>
        public void FreeBSTR(string text)
        {
        }

        public long GetTimeStampEx(int flags)
        {
            return DateTime.Now.Ticks;
        }

        /// <summary>Elapsed time between two GetTimeStampEx values, as text.</summary>
        public string GetTimeDiff(long endTimeStamp, long startTimeStamp)
        {
            return TimeSpan.FromTicks(endTimeStamp - startTimeStamp).ToString();
        }

        /// <summary>The _IAPIEvents connection point: keeps the advised sinks.</summary>
        class ConnectionPoint : IConnectionPoint
        {
            readonly Dictionary<int, object> sinks = new Dictionary<int, object>();
            int lastCookie;

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                lock (sinks) sinks.Add(pdwCookie = ++lastCookie, pUnkSink);
            }

            public void Unadvise(int dwCookie)
            {
                lock (sinks) sinks.Remove(dwCookie);
            }

            /// <summary>Calls the member on every advised sink; returns their results.</summary>
            public object[] Notify(string member, params object[] args)
            {
                object[] current;
                lock (sinks) current = sinks.Values.ToArray();
                return current.Select(sink => sink.GetType().GetMethod(member).Invoke(sink, args)).ToArray();
            }

            public void GetConnectionInterface(out Guid pIID)
            {
                throw new NotSupportedException();
            }

            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
            {
                throw new NotSupportedException();
            }

            public void EnumConnections(out IEnumConnections ppEnum)
            {
                throw new NotSupportedException();
            }
        }
    }
}
