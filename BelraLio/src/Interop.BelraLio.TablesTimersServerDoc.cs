/*
 * Declares part of a COM interface whose members are dispatched by DispId to a native component:
 * int-handled string tables, an input combo box, the process id, timers, a server document
 * connection with SQL posting, and window layouts, plus delegates for timer and server document
 * events. Members named get_ with SpecialName are property getters that take arguments, so callers
 * see them as parameterized properties.
 */
using BelraLio;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelraLio
{
    public partial interface IAPI
    {
        /// <summary>
        /// The returned int is of the kind the next two members take as hStringTable, so allocate
        /// first, add items, then free.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x4c), SpecialName]
        int get_MallocStringTable([In] int nbStringItem);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x4d), SpecialName]
        int get_AddStringTableItem([In] int hStringTable, [In, MarshalAs(UnmanagedType.BStr)] string StrItem);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x51)]
        void FreeStringTable([In] int hStringTable);
        /// <summary>
        /// x and y default to -1 when omitted; the BSTR result is marshaled to a managed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x26)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_InputComboBox([In] int hWndParent, [In, MarshalAs(UnmanagedType.BStr)] string Title, [In] int DataType, [In] int x = -1, [In] int y = -1);
        [DispId(0x85)]
        int GetCurrentProcessId
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x85)]
            get;
        }
        /// <summary>
        /// Interval defaults to 1000 when omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0xa2)]
        int get_SetTimer([In] int Interval = 1000);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0xa3), SpecialName]
        int get_KillTimer([In] int IDTimerEvent);
        /// <summary>
        /// svr_port defaults to 8088 and encryptingDataLength to -1 when omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0xb9)]
        int get_ServerDocConnect([In, MarshalAs(UnmanagedType.BStr)] string host_or_ip, [In] int svr_port = 8088, [In] int encryptingDataLength = -1);
        /// <summary>
        /// Being a read-only property, reading it performs the disconnect call and yields its int
        /// result.
        /// </summary>
        [DispId(0xba)]
        int ServerDocDisconnect
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0xba)]
            get;
        }
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0xbb)]
        int get_ServerDocPostSQLFields([In, MarshalAs(UnmanagedType.BStr)] string FieldNames);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0xbc), SpecialName]
        int get_ServerDocPostSQLQuery([In, MarshalAs(UnmanagedType.BStr)] string SQLQuery, [In, MarshalAs(UnmanagedType.BStr)] string SQLiteFile);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0xc0), SpecialName]
        int get_SaveWindowLayout([In] int hWnd, [In, MarshalAs(UnmanagedType.BStr)] string LayoutName);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0xc1), SpecialName]
        int get_RestoreWindowLayout([In] int hWnd, [In, MarshalAs(UnmanagedType.BStr)] string LayoutName);
    }

    /// <summary>
    /// TypeIdentifier lets the runtime treat this delegate as equivalent to a type with the same
    /// GUID and name in another assembly.
    /// </summary>
    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onServerDocDataEventHandler")]
    public delegate int _IAPIEvents_onServerDocDataEventHandler([In] int DataRows, [In] int RowCount, [In] int DataSize);

    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onServerDocStatusEventHandler")]
    public delegate int _IAPIEvents_onServerDocStatusEventHandler([In] int Status);

    [TypeIdentifier("4fcd2b75-f177-4edc-a004-4273dcafc679", "BelraLio._IAPIEvents_onTimerEventHandler")]
    public delegate int _IAPIEvents_onTimerEventHandler([In] int IDTimerEvent);
}
