/*
 * Declares the managed view of a COM automation library: one dispatch interface whose members are
 * reached by DispId, and delegate types shaped to match that library's event callbacks. Most
 * members take or return plain int handles, so a number returned by one call (a socket client,
 * socket object or task queue) is passed into later calls through parameters such as
 * hSocketClient, hSocketObject and hTaskQueueObject. The TypeIdentifier attributes let the runtime
 * treat these declarations as equivalent to the library's own types by GUID and name, and no
 * member here has a managed body.
 */
namespace BelraLio
{
    using System.Runtime.InteropServices;

    [ComImport()]
    [Guid("1CF8638D-DBE5-47B3-9C84-4AB68B77FA9B")]
    [TypeIdentifier()]
    public partial interface IAPI
    {

        /// <summary>
        /// The DispId is the number the COM side dispatches on, so changing it would invoke a
        /// different member; being a property, every read is a fresh call into the library.
        /// </summary>
        [DispId(3)]
        int CreateSocketClientObjectEx
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [DispId(3)]
            get;
        }

        /// <summary>
        /// C# permits parameterized properties only as indexers, so this indexed getter is named
        /// ConnectSocketServerObject through IndexerName; reading api[host, port, client] performs
        /// the call with the host marshalled as a BStr and the two ints passed by value.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("ConnectSocketServerObject")]
        [DispId(5)]
        int this[[In, MarshalAs(UnmanagedType.BStr)] string host_or_ip, [In] int svr_port, [In] int hSocketClient]
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [DispId(5)]
            get;
        }

        /// <summary>
        /// SpecialName with the get_ prefix keeps this the getter of a parameterized property on
        /// the COM side while C# calls it as an ordinary method; pData travels as a BStr and
        /// data_size is passed separately, not derived from the string.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(7)]
        int get_SendSocketObjectData([In] int hSocketObject, [In, MarshalAs(UnmanagedType.BStr)] string pData, [In] int data_size);

        /// <summary>
        /// Optional with DefaultParameterValue lets callers omit the last two arguments, which then
        /// arrive as 1 and -1.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(10)]
        void EnableSocketObjectDataEncryption([In] int hSocketObject, [In, Optional, DefaultParameterValue(1)] int enable_or_disable, [In, Optional, DefaultParameterValue(-1)] int encodingDataSize);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(13)]
        void SetConsoleTitle([In, MarshalAs(UnmanagedType.BStr)] string Title);

        /// <summary>
        /// The pending counts are read per handle; each read is a separate call, so two reads may
        /// differ if traffic moves in between.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(16)]
        int get_SocketObjectPendingInboundMessageCount([In] int hSocketObject);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(17)]
        int get_SocketObjectPendingOutboundMessageCount([In] int hSocketObject);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(18)]
        void PeekSocketClientObjectStatsOnReceivedData([In] int hSocketClientObject);

        /// <summary>
        /// Callers may omit the handle, in which case 0 is sent; the same default applies to the
        /// three packet counters that follow.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(19)]
        int get_SocketSplittedPackets([In, Optional, DefaultParameterValue(0)] int hSocketClientObject);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(20)]
        int get_SocketOverlappedPackets([In, Optional, DefaultParameterValue(0)] int hSocketClientObject);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(21)]
        int get_SocketSimplePackets([In, Optional, DefaultParameterValue(0)] int hSocketClientObject);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(22)]
        int get_SocketWrongPackets([In, Optional, DefaultParameterValue(0)] int hSocketClientObject);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(23)]
        void ClearConsole();

        /// <summary>
        /// The returned BStr is converted by the marshaller into a managed string.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(24)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_GetSocketObjectVersion([In] int hSocketObject);

        /// <summary>
        /// nbWorkerThread defaults to 1 when omitted; the returned int is the queue handle expected
        /// by AddTask and GetPendingTaskCount.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(29)]
        int get_CreateTaskQueueObject([In, Optional, DefaultParameterValue(1)] int nbWorkerThread);

        /// <summary>
        /// task_localstorage is passed as a plain int, with the same shape as the value the onRun
        /// callback receives.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(30)]
        int get_AddTask([In] int hTaskQueueObject, [In] int task_localstorage);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(31)]
        int get_GetPendingTaskCount([In] int hTaskQueueObject);

        /// <summary>
        /// regString may be omitted.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(53)]
        void AppRegister([In, MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue("")] string regString);

        /// <summary>
        /// lpString is an int passed by value, not marshalled as a string, so the caller supplies
        /// the raw number.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(55)]
        void FreeString([In] int lpString);

        /// <summary>
        /// Takes the same raw int form as FreeString and returns a managed string produced from the
        /// BStr result.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(56)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_ConvertStringToBSTR([In] int lpString);

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(58)]
        void AppUnregister();

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [DispId(84)]
        void Echo([In, MarshalAs(UnmanagedType.BStr)] string strMessage);

        /// <summary>
        /// Read-only property; each access calls into the library.
        /// </summary>
        [DispId(90)]
        int GetCurrentThreadId
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [DispId(90)]
            get;
        }

        [DispId(103)]
        int GetCurrentPooledThreadId
        {
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            [DispId(103)]
            get;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [DispId(113)]
        int get_ProbeMemoryStatus([In] int InfoType);
    }

    /// <summary>
    /// Each delegate's TypeIdentifier pairs the same scope GUID with its full type name, which is
    /// what lets it be matched to the library's event type; this one returns a BStr marshalled to
    /// string.
    /// </summary>
    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_AppEventHelpEventHandler")]
    [return: MarshalAs(UnmanagedType.BStr)]
    public delegate string _IAPIEvents_AppEventHelpEventHandler();

    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onAppEventEventHandler")]
    public delegate void _IAPIEvents_onAppEventEventHandler([In] int EventID);

    /// <summary>
    /// The handler receives the owning socket handle, a BStr description and an error number, and
    /// returns an int to the caller.
    /// </summary>
    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onConnectionStateEventHandler")]
    public delegate int _IAPIEvents_onConnectionStateEventHandler([In] int hOwnerSocket, [In, MarshalAs(UnmanagedType.BStr)] string state_desc, [In] int error_number);

    /// <summary>
    /// raw_data arrives as an int, not a byte buffer, so the handler gets a number alongside
    /// data_size rather than the data itself.
    /// </summary>
    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onDataEventHandler")]
    public delegate int _IAPIEvents_onDataEventHandler([In] int hOwnerSocket, [In] int raw_data, [In] int data_size);

    /// <summary>
    /// The handler receives an int task_local_storage and returns an int.
    /// </summary>
    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onRunEventHandler")]
    public delegate int _IAPIEvents_onRunEventHandler([In] int task_local_storage);
}
