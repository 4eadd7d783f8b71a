// Stand-in for the GarlaRex COM component's type library (BelraLio): the types that the programs
// compile against. APIClass.cs holds the stand-in object itself.
namespace BelraLio
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [Guid("1CF8638D-DBE5-47B3-9C84-4AB68B77FA9B")]
    public interface IAPI
    {
        [DispId(13)]
        void SetConsoleTitle(string Title);

        [DispId(14)]
        void SetCPUCoreAffinity(string CoreAffinity);

        [DispId(29)]
        [IndexerName("CreateTaskQueueObject")]
        int this[int nbWorkerThread] { get; }

        [DispId(30)]
        int get_AddTask(int hTaskQueueObject, int task_localstorage);

        [DispId(53)]
        void AppRegister(string regString = "");

        [DispId(84)]
        void Echo(string strMessage);

        [DispId(103)]
        int GetCurrentPooledThreadId { get; }

        [DispId(113)]
        int get_ProbeMemoryStatus(int InfoType);

        [DispId(131)]
        void Terminate(int ProcessID);

        [DispId(133)]
        int GetCurrentProcessId { get; }

        [DispId(146)]
        int get_AppAutoRestart(string commandLine = "");

        [DispId(151)]
        void Sleep(int milliSeconds);

        [DispId(194)]
        void EncryptString(int stringData, int stringDataSize, string Password = "P@SSPORT_2324");

        void SetWindowText(int hWnd, string text);
    }

    public delegate int _IAPIEvents_onRunEventHandler(int task_local_storage);

    public interface _IAPIEvents_Event
    {
        event _IAPIEvents_onRunEventHandler onRun;
    }

    /// <summary>
    /// Because CoClass names the managed APIClass, new API() builds an APIClass directly, with no
    /// COM activation as a real interop type would do.
    /// </summary>
    [ComImport]
    [Guid("1CF8638D-DBE5-47B3-9C84-4AB68B77FA9B")]
    [CoClass(typeof(APIClass))]
    public interface API : IAPI, _IAPIEvents_Event
    {
    }
}
