' Polls the signal strength of a wireless adapter through the NDISUIO driver on Windows CE and
' shows it as one of five tray icons. Form1_Load opens the driver, looks up the adapter name,
' builds the exit menu and starts the timer. The first tick hides the form, adds the tray icon and
' hooks EventWindow's callback; every later tick queries the RSSI OID, maps it to an icon index
' and updates the icon and tooltip. The tray record lives in shared fields nid and structPtr, so
' CreateNotifyIcon must run before ModifyNotifyIcon, ModifyNotifyIconTip or DestroyNotifyIcon.
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' Hidden message window whose handle is given to the tray icon and the popup menu; each message
''' goes to the base class first, and only the two ids stored by Form1 are passed on to
''' MsgProcessedEvent.
''' </summary>
Friend Class EventWindow
    Inherits MessageWindow

    ''' <summary>
    ''' Set on the first timer tick to the id returned by CreateNotifyIcon.
    ''' </summary>
    Public msgIdicon As Integer
    Public msgIdmenu As Integer

    Protected Overrides Sub WndProc( _
    ByRef m As Message)
        MyBase.WndProc(m)
        If ((m.Msg = msgIdicon) Or (m.Msg = msgIdmenu)) Then
            ' The delegate is assigned on the first timer tick, and the Message is passed ByRef to
            ' the handler.
            MsgProcessedEvent.Invoke(m)
        End If
    End Sub

    Public MsgProcessedEvent As MsgProcessedEventHandler

    Public Delegate Sub MsgProcessedEventHandler( _
    ByRef msg As Message)

End Class

Public Class Form1


    ''' <summary>
    ''' Byte-buffer view of the binding query. Bytes 0-3 hold the index asked for, bytes 4-7 and
    ''' 8-11 the offset and byte length of the returned device name, and the name's UTF-16
    ''' characters sit at that offset in the same buffer.
    ''' </summary>
    Public Structure NDISUIO_QUERY_BINDING
        Public bBuffer() As Byte

        Public Sub New(ByVal size As Integer)
            ' ReDim takes an upper bound, so a size of 1024 gives 1025 bytes.
            ReDim bBuffer(size)
        End Sub

        Public WriteOnly Property BindingIndex() As Integer
            Set(ByVal Value As Integer)
                Dim tmp() As Byte = BitConverter.GetBytes(Value)
                Array.Copy(tmp, 0, bBuffer, 0, tmp.Length)
            End Set
        End Property

        Public ReadOnly Property DeviceNameOffset() As Integer
            Get
                Return BitConverter.ToInt32(bBuffer, 4)
            End Get
        End Property

        Public ReadOnly Property DeviceNameLength() As Integer
            Get
                Return BitConverter.ToInt32(bBuffer, 8)
            End Get
        End Property

        Default Public ReadOnly Property cBuffer(ByVal index As Integer) As Char
            Get
                ' Reads the two bytes at index as one UTF-16 char, so index is a byte offset and
                ' callers step by 2.
                Return BitConverter.ToChar(bBuffer, index)
            End Get
        End Property

    End Structure
    ''' <summary>
    ''' Byte-buffer view of an OID query. Bytes 0-3 hold the OID, bytes 4-7 the address of the
    ''' device name in native memory, and the driver writes its answer from byte 8 on.
    ''' </summary>
    Public Structure NDISUIO_QUERY_OID
        Public bBuffer() As Byte

        Public Sub New(ByVal s As String, ByVal size As Integer)
            ' An upper bound of 8 + size gives 9 + size bytes; with size 4 that is 13, enough for
            ' the 8-byte header and a 4-byte value.
            ReDim bBuffer(8 + size)
            ' Copies the name to a native block and stores its address in bytes 4-7; Free must be
            ' called to release that block.
            Me.ptcDeviceName = Memory.StringToHLocalUni(s)
        End Sub

        Public Sub Free()
            Memory.FreeHLocal(Me.ptcDeviceName)
        End Sub

        Public WriteOnly Property Oid() As Integer
            Set(ByVal Value As Integer)
                Dim tmp() As Byte = BitConverter.GetBytes(Value)
                Array.Copy(tmp, 0, bBuffer, 0, tmp.Length)
            End Set
        End Property

        Public Property ptcDeviceName() As IntPtr
            Get
                Return BitConverter.ToInt32(bBuffer, 4)
            End Get
            Set(ByVal Value As IntPtr)
                ' Stores the address as 32 bits.
                Dim tmp() As Byte = BitConverter.GetBytes(CUInt(Value.ToInt32()))
                Array.Copy(tmp, 0, bBuffer, 4, tmp.Length)
            End Set
        End Property

        Public ReadOnly Property Data() As Integer
            Get
                ' The first 4 bytes after the header, read as a signed integer, such as an RSSI in
                ' dBm or a medium code.
                Return BitConverter.ToInt32(bBuffer, 8)
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' Members count up from 0, so NdisPhysicalMediumWirelessLan is 1, the value compared with the
    ''' medium query's result.
    ''' </summary>
    Enum NDIS_PHYSICAL_MEDIUM
        NdisPhysicalMediumUnspecified
        NdisPhysicalMediumWirelessLan
        NdisPhysicalMediumCableModem
        NdisPhysicalMediumPhoneLine
        NdisPhysicalMediumPowerLine
        NdisPhysicalMediumDSL
        NdisPhysicalMediumFibreChannel
        NdisPhysicalMedium1394
        NdisPhysicalMediumWirelessWan
        NdisPhysicalMediumNative802_11
        NdisPhysicalMediumMax
    End Enum

    'Win32API
    Public Const NDISUIO_DEVICE_NAME As String = "UIO1:"

    'ErrorValue
    Public Const INVALID_HANDLE_VALUE As Integer = -1

    'Accesss
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000

    'FileShareMode
    Public Const OPEN_EXISTING As Integer = 3

    'FileAttributes
    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

    'NDIS defined constants
    Public Const FILE_DEVICE_NETWORK As Integer = &H12
    Public Const METHOD_BUFFERED As Integer = 0
    Public Const FILE_ANY_ACCESS As Integer = 0

    'Object.Identifiers
    Public Const OID_GEN_PHYSICAL_MEDIUM As Integer = &H10202
    Public Const OID_802_11_RSSI As Integer = &HD010206
    Public Const OID_802_11_BSSID_LIST As Integer = &HD010217
    Public Const OID_802_11_SSID As Integer = &HD010102

    Public Const ERROR_NO_MORE_ITEMS As Integer = 259

    Public Declare Function CreateFile Lib "Coredll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAtributes As Integer, ByVal dwCreateDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    <DllImport("Coredll", EntryPoint:="CloseHandle", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function
    <DllImport("Coredll", EntryPoint:="DeviceIoControl", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function QueryBinding(ByVal hNdis As Integer, ByVal IoControlCode As Integer, ByRef InBuffer As Byte, ByVal InBufferSize As Integer, ByRef OutBuffer As Byte, ByVal OutBufferSize As Integer, ByRef BytesReturned As Integer, ByRef Overlapped As Integer) As Boolean
    End Function
    <DllImport("Coredll", EntryPoint:="DeviceIoControl", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function GetOidValue(ByVal hNdis As Integer, ByVal IoControlCode As Integer, ByRef InBuffer As Byte, ByVal InBufferSize As Integer, ByRef OutBuffer As Byte, ByVal OutBufferSize As Integer, ByRef BytesReturned As Integer, ByRef Overlapped As Integer) As Boolean
    End Function
    <DllImport("Coredll", EntryPoint:="GetLastError", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function GetLastError() As Integer
    End Function

    ''' <summary>
    ''' CTL_CODE is an instance method, so both codes are computed when the form is constructed.
    ''' </summary>
    Public IOCTL_NDISUIO_QUERY_BINDING As Integer = CTL_CODE(FILE_DEVICE_NETWORK, &H203, METHOD_BUFFERED, FILE_ANY_ACCESS)
    Public IOCTL_NDISUIO_QUERY_OID_VALUE As Integer = CTL_CODE(FILE_DEVICE_NETWORK, &H201, METHOD_BUFFERED, FILE_ANY_ACCESS)
    ''' <summary>
    ''' Handle from CreateFile, or -1 when the open failed; both driver queries pass it to
    ''' DeviceIoControl.
    ''' </summary>
    Public hNdis As Long
    ''' <summary>
    ''' Stays empty until a wireless binding is found, and the timer retries the lookup while it is
    ''' empty.
    ''' </summary>
    Public DeviceName As String = ""


    ''' <summary>
    ''' Packs the four fields into an I/O control code. For example, device &amp;H12, function
    ''' &amp;H203 and zero method and access give &amp;H120000 Or &amp;H80C = &amp;H12080C; function
    ''' &amp;H201 gives &amp;H120804.
    ''' </summary>
    Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
        Return (DeviceType << 16) Or (Access << 14) Or (Func << 2) Or Method
    End Function


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "WlanRSSI"
        ' Opens the driver for reading and writing. On -1 the name lookup is skipped here and left
        ' to the timer.
        hNdis = CreateFile(NDISUIO_DEVICE_NAME, (GENERIC_WRITE Or GENERIC_READ), 0, 0, OPEN_EXISTING, FILE_FLAG_OVERLAPPED Or FILE_ATTRIBUTE_NORMAL, INVALID_HANDLE_VALUE)

        If hNdis <> INVALID_HANDLE_VALUE Then
            GetNDISUIODeviceName()
        End If

        ' The first tick comes almost at once and does the one-time setup, then switches the
        ' period to one second.
        Timer1.Interval = 10
        Timer1.Enabled = True

        ' EventWindow を作成します。
        eventWnd = New EventWindow
        ' Index 0 is the no-signal icon, and 1 to 4 rise with signal strength, matching
        ' GetSignalIndex.
        IconArray(0) = My.Resources.IconX
        IconArray(1) = My.Resources.Icon0
        IconArray(2) = My.Resources.Icon1
        IconArray(3) = My.Resources.Icon2
        IconArray(4) = My.Resources.Icon3

        ' Popup menu with a single exit item, shown when the tray icon is pressed.
        hPopupMenu = CreatePopupMenu()
        Dim menustr As String
        menustr = Me.Text + " の終了"
        Dim ptrTitle As IntPtr = Memory.StringToHLocalUni(menustr)
        ' Position -1 with MF_BYPOSITION appends the item. The item id IDM_EXIT comes back as
        ' WParam of WM_COMMAND.
        InsertMenu(hPopupMenu, -1, MF_BYPOSITION, IDM_EXIT, ptrTitle)
        ' InsertMenu copies the text, so the native block can be freed at once.
        Memory.FreeHLocal(ptrTitle)

        ' Lets EventWindow forward the menu's WM_COMMAND to eventWnd_MsgProcessed.
        eventWnd.msgIdmenu = WM_COMMAND

    End Sub

    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Teardown runs on close, including the close chosen from the tray menu.
        CloseHandle(hNdis)
        ' Removes the tray icon through structPtr, frees that block and destroys the icon handle
        ' last shown.
        DestroyNotifyIcon(eventWnd, hIcon)
        DestroyMenu(hPopupMenu)
    End Sub

    ''' <summary>
    ''' Maps an RSSI in dBm to an icon index in 20 dB bands: -35 gives 4, -55 gives 3, -75 gives 2
    ''' and -95 gives 1. Values of 0 or above and values below -100 give 0.
    ''' </summary>
    Private Function GetSignalIndex(ByVal signal As Integer) As Integer
        Dim index As Integer
        ' A reading of 0 comes from an untouched query buffer, so it is treated as no signal.
        If 0 <= signal Then
            index = 0
        ElseIf -40 <= signal Then
            index = 4
        ElseIf -60 <= signal Then
            index = 3
        ElseIf -80 <= signal Then
            index = 2
        ElseIf -100 <= signal Then
            index = 1
        Else
            index = 0
        End If
        Return index
    End Function

    ''' <summary>
    ''' True until the first tick has done its one-time setup.
    ''' </summary>
    Dim initial As Boolean = True
    Dim index As Integer = 0


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The first tick hides the form and creates the tray icon, and only later ticks read the
        ' signal.
        If initial Then
            initial = False
            Me.Visible = False
            ' One-second polling from here on.
            Timer1.Interval = 1000

            '初回だけアイコンを登録
            hIcon = IconArray(0).Handle
            ' The tray icon starts with the no-signal image and its tooltip text.
            iconMsg = CreateNotifyIcon(eventWnd, _
            hIcon, "LEVEL")
            ' EventWindow must match the registered callback id to forward tray clicks.
            eventWnd.msgIdicon = iconMsg

            ' Register the event procedure and wait for requests.
            eventWnd.MsgProcessedEvent = AddressOf eventWnd_MsgProcessed
        Else
            ' Retries the adapter lookup on every tick until a wireless binding is found.
            If (DeviceName.Length = 0) Then
                GetNDISUIODeviceName()
            End If

            Dim value As Integer = GetSignalValue()
            index = GetSignalIndex(value)

            ' Keeps index within the five entries of IconArray.
            If index >= 5 Then
                index = 0
            End If

            Dim newIcon As IntPtr = IconArray(index).Handle
            ' The tray is updated only when the band changes, because each band maps to one fixed
            ' icon handle.
            If newIcon <> hIcon Then
                hIcon = newIcon
                ModifyNotifyIcon(eventWnd, hIcon)
            End If

            ' At index 0 the tooltip keeps its last text.
            If (index > 0) Then
                ModifyNotifyIconTip(eventWnd, value.ToString() + "db")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sends an RSSI query for DeviceName through DeviceIoControl, using one buffer as both input
    ''' and output, and returns the signed value at byte 8. When the driver writes nothing, the
    ''' fresh buffer yields 0, which GetSignalIndex maps to no signal.
    ''' </summary>
    Private Function GetSignalValue() As Integer
        Dim ret As Integer
        Dim err As Integer
        Dim BytesReturned As Integer = 0
        Dim OutBufferSize As Integer
        Dim InBufferSize As Integer
        Dim value As Integer

        ' Size 4 leaves room for the 32-bit RSSI after the header.
        Dim QuerySignal As NDISUIO_QUERY_OID = New NDISUIO_QUERY_OID(DeviceName, 4)
        QuerySignal.Oid = OID_802_11_RSSI

        ret = 0
        OutBufferSize = QuerySignal.bBuffer.Length
        InBufferSize = QuerySignal.bBuffer.Length

        ' The header goes in, and the value comes back after it in the same bytes.
        If GetOidValue(hNdis, IOCTL_NDISUIO_QUERY_OID_VALUE, QuerySignal.bBuffer(0), InBufferSize, QuerySignal.bBuffer(0), OutBufferSize, BytesReturned, ret) = False Then
            err = GetLastError()
        End If

        value = QuerySignal.Data
        ' Releases the native copy of the name made in the constructor.
        QuerySignal.Free()

        Return value
    End Function

    ''' <summary>
    ''' Walks the driver's bindings and keeps the name of the first wireless adapter in DeviceName.
    ''' DeviceName stays empty when there is none.
    ''' </summary>
    Public Sub GetNDISUIODeviceName()
        Dim ret As Integer = 0
        Dim BytesReturned As Integer = 0
        Dim BindingIndex As Integer = 0

        Do
            ' A fresh zeroed buffer for each index, so nothing from the previous binding remains.
            Dim QueryBindingBuffer As NDISUIO_QUERY_BINDING = New NDISUIO_QUERY_BINDING(1024)
            QueryBindingBuffer.BindingIndex = BindingIndex
            If QueryBinding(hNdis, IOCTL_NDISUIO_QUERY_BINDING, QueryBindingBuffer.bBuffer(0), QueryBindingBuffer.bBuffer.Length, QueryBindingBuffer.bBuffer(0), QueryBindingBuffer.bBuffer.Length, BytesReturned, ret) = False Then
                ' Past the last binding the driver answers ERROR_NO_MORE_ITEMS. Any other error ends
                ' the walk as well, as the next index would meet it again; the timer tries again.
                Exit Do
            End If

            ' The name's length is in bytes and counts its terminating NUL.
            Dim name As String = ""
            ' The last offset is offset + length - 2. For example, a 12-byte name at offset 40
            ' reads bytes 40, 42 through 50, which is five characters and the NUL.
            For offset As Integer = QueryBindingBuffer.DeviceNameOffset To QueryBindingBuffer.DeviceNameOffset + QueryBindingBuffer.DeviceNameLength - 2 Step 2
                If QueryBindingBuffer(offset) = ChrW(0) Then
                    Exit For
                End If
                name = name + QueryBindingBuffer(offset)
            Next

            ' Asks this binding for its physical medium. If the query fails the medium stays
            ' Unspecified, and the binding is skipped.
            Dim QueryMedium As NDISUIO_QUERY_OID = New NDISUIO_QUERY_OID(name, 4)
            QueryMedium.Oid = OID_GEN_PHYSICAL_MEDIUM
            Dim medium As Integer = NDIS_PHYSICAL_MEDIUM.NdisPhysicalMediumUnspecified
            If GetOidValue(hNdis, IOCTL_NDISUIO_QUERY_OID_VALUE, QueryMedium.bBuffer(0), QueryMedium.bBuffer.Length, QueryMedium.bBuffer(0), QueryMedium.bBuffer.Length, BytesReturned, ret) Then
                medium = QueryMedium.Data
            End If
            QueryMedium.Free()

            ' Only the first wireless LAN binding is kept; any other medium moves on to the next
            ' index.
            If medium = NDIS_PHYSICAL_MEDIUM.NdisPhysicalMediumWirelessLan Then
                DeviceName = name
                Exit Do
            End If
            BindingIndex += 1
        Loop
    End Sub

    Dim eventWnd As EventWindow

    ''' <summary>
    ''' An upper bound of 4 gives five icons, indices 0 to 4.
    ''' </summary>
    Dim IconArray(4) As Icon
    Dim hIcon As IntPtr
    ''' <summary>
    ''' Callback id from RegisterWindowMessage, which tells tray events apart from menu commands.
    ''' </summary>
    Dim iconMsg As Integer

    ''' <summary>
    ''' Tray callbacks carry the mouse event in LParam, and a left press opens the menu at a fixed
    ''' screen point. A WM_COMMAND whose WParam is IDM_EXIT closes the form, which runs
    ''' Form1_Closed.
    ''' </summary>
    Private Sub eventWnd_MsgProcessed( _
    ByRef m As Message)
        If m.Msg = iconMsg Then
            Dim ret As Boolean
            Select Case m.LParam
                ' Double clicks and mouse moves are matched but do nothing.
                Case WM_LBUTTONDBLCLK
                Case WM_LBUTTONDOWN
                    ret = TrackPopupMenuEx(hPopupMenu, _
                      TPM_BOTTOMALIGN Or TPM_RIGHTALIGN, _
                      X_RIGHT, Y_BOTTOM, eventWnd.Hwnd, _
                      IntPtr.Zero)
                    ' Check if it succeeded.
                    If Not (ret = True) Then
                    End If
                Case WM_MOUSEMOVE

            End Select
        ElseIf m.Msg = WM_COMMAND Then
            Select Case m.WParam
                Case IDM_EXIT
                    Me.Close()
            End Select
        End If
    End Sub


#Region "NotifyIcon"

    ''' <summary>
    ''' Holds only the leading fields of the shell record. The tooltip is written by hand into
    ''' native memory just after it, and cbSize covers both.
    ''' </summary>
    Public Structure NOTIFYICONDATA
        Public cbSize As Integer
        Public hWnd As IntPtr
        Public uID As Integer
        Public uFlags As Integer
        Public uCallbackMessage As Integer
        Public hIcon As IntPtr
    End Structure

    ''' <summary>
    ''' Shared by the four tray methods: nid is the managed record, structPtr its native copy and
    ''' nidsize the block size.
    ''' </summary>
    Public nid As New NOTIFYICONDATA
    Public structPtr As IntPtr
    Public nidsize As Integer


    ' Tray constants for later use.
    Private Enum TrayConstants As Integer
        NIM_ADD = &H0
        NIM_MODIFY = &H1
        NIM_DELETE = &H2
        NIF_ICON = &H2
        NIF_MESSAGE = &H1
        NIF_TIP = &H4
        NIF_ALL = &H7
    End Enum

    ' Win32 function imports.
    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function RegisterWindowMessage( _
    ByVal lpMessage As String) As Integer
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function DestroyIcon( _
    ByVal hIcon As IntPtr) As IntPtr
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function Shell_NotifyIcon( _
    ByVal dwMessage As TrayConstants, _
    ByVal lpData As IntPtr) As Boolean
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function SetForegroundWindow( _
    ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function GetDesktopWindow() As IntPtr
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function CreatePopupMenu() As IntPtr
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function DestroyMenu(ByVal hMenu As IntPtr) As Boolean
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function TrackPopupMenuEx( _
    ByVal hMenu As IntPtr, _
    ByVal fuFlags As Integer, _
    ByVal x As Integer, ByVal y As Integer, _
    ByVal hWnd As IntPtr, _
    ByVal lptpm As IntPtr) As Boolean
    End Function

    <DllImport("coredll", _
    SetLastError:=True)> _
    Private Shared Function InsertMenu( _
    ByVal hMenu As Integer, _
    ByVal uPosition As Integer, _
    ByVal uFlags As Integer, _
    ByVal uIDNewItem As IntPtr, _
    ByVal lpNewItem As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Builds the record with uID 1 and a newly registered callback message for notifyWindow. It
    ''' writes the record and the NUL-terminated tooltip into a new native block kept in structPtr,
    ''' adds the icon, and returns the message id.
    ''' </summary>
    Public Shared Function CreateNotifyIcon( _
    ByVal notifyWindow As MessageWindow, _
    ByVal icon As IntPtr, ByVal Tooltip As String) _
    As Integer


        ' Set the Win32 structure.
        Form1.nidsize = Marshal.SizeOf(Form1.nid) _
            + 64 * Marshal.SystemDefaultCharSize

        ' Register a unique Tray message.
        Dim trayMsg As Integer = RegisterWindowMessage("NotifyIconMsg")

        ' Populate the structure.
        Form1.nid.cbSize = Form1.nidsize
        Form1.nid.hIcon = icon
        Form1.nid.hWnd = notifyWindow.Hwnd
        Form1.nid.uCallbackMessage = trayMsg
        ' Every later tray call uses the same uID 1 and window to name this icon.
        Form1.nid.uID = 1
        ' All three flags are set, so the shell reads the icon, the callback message and the
        ' tooltip.
        Form1.nid.uFlags = TrayConstants.NIF_MESSAGE _
          Or TrayConstants.NIF_ICON Or TrayConstants.NIF_TIP

        ' Marshal the output to a pointer.
        Form1.structPtr = Memory.AllocHLocal(Form1.nidsize)
        ' Writes the record at the start of the block, leaving the tooltip space after it.
        Marshal.StructureToPtr(Form1.nid, _
          Form1.structPtr, False)

        ' Get a Char array.
        Dim iconText As Char() = (Tooltip & ChrW(0)).ToCharArray()
        ' Copy the null-terminated string to the pointer.
        Marshal.Copy(iconText, 0, _
          New IntPtr(Form1.structPtr.ToInt32() + _
            Marshal.SizeOf(Form1.nid)), iconText.Length)

        ' Create the tray icon.
        Dim ret As Boolean = Shell_NotifyIcon( _
            TrayConstants.NIM_ADD, Form1.structPtr)
        ' Check to see if Shell_NotifyIcon was successful.
        If Not (ret = True) Then
            Dim lastError As Integer = Marshal.GetLastWin32Error()
        End If
        Return trayMsg
    End Function

    ''' <summary>
    ''' Reuses the block in structPtr from earlier calls to delete icon 1 and then frees it, so no
    ''' tray method may run after this.
    ''' </summary>
    Public Shared Sub DestroyNotifyIcon( _
    ByVal notifyWindow As MessageWindow, _
    ByVal icon As IntPtr)

        ' Populate the structure.
        Form1.nid.hWnd = notifyWindow.Hwnd
        Form1.nid.uID = 1

        ' Remove the tray icon.
        Dim ret As Boolean = Shell_NotifyIcon( _
            TrayConstants.NIM_DELETE, Form1.structPtr)
        ' Check to see if Shell_NotifyIcon was successful. 
        If Not (ret = True) Then
            Dim lastError As Integer = Marshal.GetLastWin32Error()
        End If

        ' Free the pointer.
        Memory.FreeHLocal(Form1.structPtr)
        ' Destroys the icon handle passed in, which is the one last shown.
        DestroyIcon(icon)

    End Sub

    ''' <summary>
    ''' Updates only the image: uFlags is NIF_ICON, so the tooltip bytes after the record are left
    ''' as they were.
    ''' </summary>
    Public Shared Sub ModifyNotifyIcon( _
    ByVal notifyWindow As MessageWindow, _
    ByVal icon As IntPtr)

        ' Populate the structure.
        Form1.nid.hWnd = notifyWindow.Hwnd
        ' uFlags stays NIF_ICON in nid until the next call overwrites it.
        Form1.nid.uFlags = TrayConstants.NIF_ICON
        Form1.nid.hIcon = icon
        Form1.nid.uID = 1

        ' Marshal to the pointer.
        Marshal.StructureToPtr(Form1.nid, _
          Form1.structPtr, False)

        ' Modify the icon.
        Dim ret As Boolean = Shell_NotifyIcon( _
            TrayConstants.NIM_MODIFY, Form1.structPtr)
        ' Check to see if Shell_NotifyIcon was successful. 
        If Not (ret = True) Then
            Dim lastError As Integer = Marshal.GetLastWin32Error()
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the record with only NIF_TIP and then copies the new text, such as "-67db" plus
    ''' NUL, into the space after it.
    ''' </summary>
    Public Shared Sub ModifyNotifyIconTip( _
    ByVal notifyWindow As MessageWindow, _
    ByVal Tooltip As String)

        ' Populate the structure.
        Form1.nid.hWnd = notifyWindow.Hwnd
        Form1.nid.uFlags = TrayConstants.NIF_TIP
        Form1.nid.uID = 1

        ' Marshal to the pointer.
        Marshal.StructureToPtr(Form1.nid, _
          Form1.structPtr, False)


        ' Get a Char array.
        Dim iconText As Char() = (Tooltip & ChrW(0)).ToCharArray()
        ' Copy the null-terminated string to the pointer.
        Marshal.Copy(iconText, 0, _
          New IntPtr(Form1.structPtr.ToInt32() + _
            Marshal.SizeOf(Form1.nid)), iconText.Length)

        ' Modify the icon.
        Dim ret As Boolean = Shell_NotifyIcon( _
            TrayConstants.NIM_MODIFY, Form1.structPtr)
        ' Check to see if Shell_NotifyIcon was successful. 
        If Not (ret = True) Then
            Dim lastError As Integer = Marshal.GetLastWin32Error()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Mouse event codes that arrive in LParam of the tray callback.
    ''' </summary>
    Const WM_MOUSEMOVE = &H200
    Const WM_LBUTTONDOWN = &H201
    Const WM_LBUTTONDBLCLK = &H203


    ' コンテキスト メニュー用の定数と変数を定義します。
    Public Const TPM_RIGHTALIGN As Integer = &H8
    Public Const TPM_BOTTOMALIGN As Integer = &H20
    Public Const MF_MENUBREAK As Integer = &H40
    Public Const MF_BYPOSITION As Integer = &H400
    Public Const MIIM_ID As Integer = 2
    Public Const MIIM_TYPE As Integer = &H10
    Public Const MFT_STRING As Integer = 0
    Public Const WM_COMMAND As Integer = &H111
    ''' <summary>
    ''' Screen point where the menu's bottom-right corner is placed, given the alignment flags.
    ''' </summary>
    Public Const X_RIGHT As Integer = 240
    Public Const Y_BOTTOM As Integer = 294
    Dim hPopupMenu As IntPtr

    ''' <summary>
    ''' Menu item id passed to InsertMenu and matched against WParam of WM_COMMAND.
    ''' </summary>
    Public Const IDM_EXIT As Integer = 4001
End Class
