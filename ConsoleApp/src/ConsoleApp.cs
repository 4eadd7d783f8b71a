/*
 * Hosts a COM component's event sink in a console program. Main starts a helper MTA thread and
 * then polls the shared exitApp flag every 10 ms. The sink's onAppEvent sets that flag on event
 * -9, after which Main stops any watchdog process and ends event listening through icp and cookie.
 * The sink's onRun handles task callbacks: for storage value 2 it refreshes the console title with
 * memory figures, and otherwise it recovers a TaskParams object from a GCHandle value, counts it
 * in task_exec_counter, encrypts its buffer once and prints its timestamp. AppEventHelp reports
 * those counters, and the BelraLio interfaces describe the dispatch methods both sides use.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace ConsoleApp
{
    partial class Program
    {
        public static BelraLio.API garlaRex;
        /// <summary>
        /// Sink whose watchDogProcessID Main reads at shutdown to decide whether a watchdog process
        /// must be terminated.
        /// </summary>
        public static COMEventSink comSink;
        public static bool exitApp = false;

        //To trap COM events (events sources from the COM Object)
        public static System.Runtime.InteropServices.ComTypes.IConnectionPoint icp;

        /// <summary>
        /// Connection-point cookie passed to Unadvise at shutdown; it must hold the value obtained
        /// when the sink was advised on icp.
        /// </summary>
        public static int cookie = 0;

        /// <summary>
        /// One slot per task ID: TaskParams.id 1 maps to index 0, so ids must lie in 1..7 or onRun
        /// throws IndexOutOfRangeException.
        /// </summary>
        public static int[] task_exec_counter = new int[7]; // Tasks execution counter

        [MTAThread]
        static void Main(string[] args)
        {
            Thread useless_thread = new Thread(ThreadStart);

            // The apartment state must be set before Start, because SetApartmentState throws once
            // the thread has started.
            useless_thread.SetApartmentState(ApartmentState.MTA);

            //Launch a Thread just to show you that multithreading still work along with ours
            useless_thread.Start();

            // Waits with a 10 ms sleep per pass; exitApp changes only when onAppEvent receives -9.
            while (exitApp == false)
                Thread.Sleep(10);

            //Handle the exit program (watchdog end etc..)
            if(comSink.watchDogProcessID > 0) garlaRex.Terminate(comSink.watchDogProcessID); //Stop watchdog if any
            // Stops further sink callbacks on this connection point; cookie must still hold the
            // advise value here.
            icp.Unadvise(cookie);               //End COM events listening
            useless_thread.Abort();
        }
    }

    /// <summary>
    /// Per-task state carried to onRun through a GCHandle whose IntPtr value arrives as the int
    /// task storage value.
    /// </summary>
    class TaskParams
    {
        /// <summary>
        /// 1-based task number, used both to index Program.task_exec_counter and in the console
        /// output.
        /// </summary>
        public long id;
        /// <summary>
        /// Text passed as the password argument to EncryptString and printed after an "x" as the
        /// object pointer.
        /// </summary>
        public string pointer;
        /// <summary>
        /// Handle whose target onRun reads as a byte[] and decodes as the task's timestamp text.
        /// </summary>
        public GCHandle pinnedArray;
        public IntPtr ptrChars;
        /// <summary>
        /// Byte count that EncryptString uses at ptrChars; onRun sets it to zero after the first
        /// encryption, so later runs of the same task skip that step.
        /// </summary>
        public int sizeOfChars;
    }

    /// <summary>
    /// Receives the COM object's dispatch events; only onAppEvent, AppEventHelp, the two
    /// connection-state handlers and onRun do work, and the rest return 0 or do nothing.
    /// </summary>
    class COMEventSink : BelraLio._IAPIEvents
    {
        public int watchDogProcessID = 0;
        /// <summary>
        /// API instance that the callbacks use; it must be assigned before onRun or event 8
        /// arrives, since both dereference it.
        /// </summary>
        public BelraLio.API garlaRex;

        /// <summary>
        /// Builds help text from the shared counters; for example, counter[0] = 3 yields " .TaskID
        /// 1 executed 3 times". The watchdog line appears only once a process ID has been stored.
        /// </summary>
        public string AppEventHelp()
        {
            string tasks_stats = "Tasks execution counter:\n";

            for (int i = 0; i < Program.task_exec_counter.Length; i++)
            {
                tasks_stats += " .TaskID " + (i + 1) + " executed " + Program.task_exec_counter[i] + " times\n";
            }
            return "Welcome in a COM World !\n<Enter>\n -9 to exit gracefully the program\n  8 to enable auto-restart feature\n" + ((watchDogProcessID > 0) ? "\nWatchdog Process ID: " + watchDogProcessID : "") + "\n" + tasks_stats;
        }


        /// <summary>
        /// Event -9 requests shutdown through Program.exitApp. Event 8 calls get_AppAutoRestart
        /// only while no watchdog ID is stored, so a repeated 8 doesn't call it again. Other IDs
        /// are ignored.
        /// </summary>
        public void onAppEvent(int EventID)
        {
            if (EventID == (-9))
                Program.exitApp = true;
            else if (EventID == 8 && watchDogProcessID == 0)
                watchDogProcessID = garlaRex.get_AppAutoRestart();
        }

        public void onAbort(int appID)
        {
            //Not used in our case
        }

        public int onConnectionRequest(int hSocketClientObjectProxy)
        {
            //Not used in our case
            return 0;
        }

        public int onConnectionRequestNamedPipe(int hNamedPipeClientObjectProxy)
        {
            //Not used in our case         
            return 0;
        }

        /// <summary>
        /// Writes the state text and error number without a newline; for example, state "x" with
        /// error 5 prints "x:5".
        /// </summary>
        public int onConnectionState(int hOwnerSocket, string state_desc, int error_number)
        {
            Console.Write(state_desc + ":" + error_number);
            return 0;
        }

        public int onConnectionStateNamedPipe(int hOwnerNamedPipe, string state_desc, int error_number)
        {
            Console.Write(state_desc + ":" + error_number);
            return 0;
        }

        public int onData(int hOwnerSocket, int raw_data, int data_size)
        {
            return 0;
        }

        public int onDataNamedPipe(int hOwnerNamedPipe, int raw_data, int data_size)
        {
            return 0;
        }

        public int onEndOfSlideShow(int hPlayList)
        {
            return 0;
        }

        /// <summary>
        /// Every call first sleeps 300 ms through the COM object. Storage value 2 refreshes the
        /// console title and returns before any GCHandle use; any other value must be the IntPtr of
        /// a live GCHandle to a TaskParams.
        /// </summary>
        public int onRun(int task_local_storage)
        {
            garlaRex.Sleep(300); //Your long running task here

            if (task_local_storage == 2)
            {
                int current_pid = this.garlaRex.GetCurrentProcessId;
                int MemoryUsed = this.garlaRex.get_ProbeMemoryStatus(current_pid);
                this.garlaRex.SetConsoleTitle("Own used memory: " + MemoryUsed + " Bytes | Thread number: " + this.garlaRex.get_ProbeMemoryStatus(-4) + " | Open Handle number: " + this.garlaRex.get_ProbeMemoryStatus(-7));
                return 1;
            }

            //Cast back our stored task parameters
            GCHandle receivingHandle = GCHandle.FromIntPtr((IntPtr)task_local_storage);
            // If the handle's target isn't a TaskParams, the as cast yields null and the next line
            // throws NullReferenceException.
            TaskParams objTaskParams = receivingHandle.Target as TaskParams;
            Program.task_exec_counter[objTaskParams.id - 1]++; // Count the task execution

            if (objTaskParams.sizeOfChars > 0) // Encrypt per ref the object
            {
                this.garlaRex.EncryptString((int)objTaskParams.ptrChars, objTaskParams.sizeOfChars, objTaskParams.pointer);
                objTaskParams.sizeOfChars = 0; // Avoid second entry
            }

            // Decodes the whole array with the system default encoding, so any unused bytes in the
            // pinned buffer appear in the printed timestamp.
            byte[] objFromCOM = objTaskParams.pinnedArray.Target as byte[];
            string terminated_at = Encoding.Default.GetString(objFromCOM, 0, objFromCOM.Length);
            Console.WriteLine(" TaskID: " + objTaskParams.id + ", Timestamp: " + terminated_at + ", Object pointer: x" + objTaskParams.pointer + ", Pooled Thread ID: " + garlaRex.GetCurrentPooledThreadId + ((task_local_storage == 2) ? " (Who said that COM has been ?!)" : ""));

            return 1;
        }

        public int onServerDocData(int DataRows, int RowCount, int DataSize)
        {
            return 0;
        }

        public int onServerDocStatus(int Status)
        {
            return 0;
        }

        public int onSlideShowBGColor(string SlideShow)
        {
            return 0;
        }

        public int onTimer(int IDTimerEvent)
        {
            return 0;
        }

    }

}

namespace BelraLio
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Dispatch surface of the COM API; calls are bound by these DispId numbers, so each must match
    /// the component.
    /// </summary>
    [Guid("1CF8638D-DBE5-47B3-9C84-4AB68B77FA9B")]
    [TypeIdentifier]
    [ComImport]
    public interface IAPI
    {

        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetConsoleTitle([In, MarshalAs(UnmanagedType.BStr)] string Title);

        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetCPUCoreAffinity([In, MarshalAs(UnmanagedType.BStr)] string CoreAffinity);

        /// <summary>
        /// Indexer exposed under the name CreateTaskQueueObject: reading it with a worker count
        /// (default 1) returns an int queue handle, which get_AddTask takes as its first argument.
        /// </summary>
        [DispId(29)]
        [IndexerName("CreateTaskQueueObject")]
        int this[[In] int nbWorkerThread = 1] { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(29)] get; }

        [DispId(30)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int get_AddTask([In] int hTaskQueueObject, [In] int task_localstorage);

        [DispId(53)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void AppRegister([In, MarshalAs(UnmanagedType.BStr)] string regString = "");

        [DispId(84)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Echo([In, MarshalAs(UnmanagedType.BStr)] string strMessage);

        [DispId(103)]
        int GetCurrentPooledThreadId { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(103)] get; }

        [DispId(113)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int get_ProbeMemoryStatus([In] int InfoType);

        [DispId(131)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Terminate([In] int ProcessID);

        [DispId(133)]
        int GetCurrentProcessId { [MethodImpl(MethodImplOptions.InternalCall)] [DispId(133)] get; }

        [DispId(146)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int get_AppAutoRestart([In, MarshalAs(UnmanagedType.BStr)] string commandLine = "");

        [DispId(151)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Sleep([In] int milliSeconds);

        [DispId(194)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void EncryptString([In] int stringData, [In] int stringDataSize, [In, MarshalAs(UnmanagedType.BStr)] string Password = "P@SSPORT_2324");
    }

    /// <summary>
    /// Event interface the sink implements; PreserveSig on most members means their int results go
    /// back to the COM caller as returned, instead of being converted through HRESULTs.
    /// </summary>
    [Guid("64CB4A00-B286-441F-82CB-E988983D171C")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeIdentifier]
    [ComImport]
    public interface _IAPIEvents
    {

        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onConnectionRequest([In] int hSocketClientObjectProxy);

        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onConnectionState([In] int hOwnerSocket, [In, MarshalAs(UnmanagedType.BStr)] string state_desc, [In] int error_number);

        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onData([In] int hOwnerSocket, [In] int raw_data, [In] int data_size);

        [DispId(4)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onRun([In] int task_local_storage);

        [DispId(5)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void onAbort([In] int task_local_storage);

        [DispId(6)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onConnectionRequestNamedPipe([In] int hNamedPipeClientObjectProxy);

        [DispId(7)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onConnectionStateNamedPipe([In] int hOwnerNamedPipe, [In, MarshalAs(UnmanagedType.BStr)] string state_desc, [In] int error_number);

        [DispId(8)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onDataNamedPipe([In] int hOwnerNamedPipe, [In] int raw_data, [In] int data_size);

        /// <summary>
        /// Unlike its neighbours, onAppEvent has no PreserveSig, so it uses the default
        /// HRESULT-based signature.
        /// </summary>
        [DispId(9)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void onAppEvent([In] int EventID);

        [DispId(10)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string AppEventHelp();

        [DispId(11)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onEndOfSlideShow([In] int hPlayList);

        [DispId(12)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onSlideShowBGColor([In, MarshalAs(UnmanagedType.BStr)] string SlideShow);

        [DispId(13)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onTimer([In] int IDTimerEvent);

        [DispId(14)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onServerDocStatus([In] int Status);

        [DispId(15)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int onServerDocData([In] int DataRows, [In] int RowCount, [In] int DataSize);
    }
}
