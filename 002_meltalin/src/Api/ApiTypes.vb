' Names the numeric constants and record layouts that Windows API calls take and return. The enums
' cover custom-draw stages and replies, device-change events, notification and reflected messages,
' and show, position and size modes. Others cover window styles, and the structures hold points,
' rectangles, queued messages and window size limits. The flag enums are combined with Or and
' tested with And. Several members are aliases that share one value, so a value cannot always be
' mapped back to a single name.
Imports System.Runtime.InteropServices

Namespace Api
''' <summary>
''' Values are bits to combine with Or. cdrfNotifyItemDraw and cdrfNotifySubItemDraw are both 32, so
''' asking for one also asks for the other.
''' </summary>
Public Enum CustomDrawReturnFlags As Integer
    cdrfDoDefault = 0
    cdrfNewFont = 2
    cdrfSkipDefault = 4
    cdrfNotifyPostPaint = 16
    cdrfNotifyItemDraw = 32
    cdrfNotifySubItemDraw = 32
    cdrfNotifyPostErase = 64
End Enum

Public Enum CustomDrawStateFlags As Integer
    cddsPrePaint = 1
    cddsPostPaint = 2
    cddsPreErase = 3
    cddsPostErase = 4
    ''' <summary>
    ''' Item stages are cddsItem added to a base stage, e.g. cddsItemPrePaint = 65536 + cddsPrePaint
    ''' 1 = 65537. The base stages 1 to 4 are not single bits: cddsPreErase 3 equals 1 Or 2. Compare
    ''' the stage part for equality rather than testing it with And.
    ''' </summary>
    cddsItem = 65536
    cddsItemPrePaint = 65537
    cddsItemPostPaint = 65538
    cddsItemPreErase = 65539
    cddsItemPostErase = 65540
    ''' <summary>
    ''' Added on top of an item stage, e.g. 131072 Or 65537 = 196609.
    ''' </summary>
    cddsSubItem = 131072
End Enum

Public Enum DeviceChangeMessages As Integer
    dbtDeviceArrival = 32768
    dbtDeviceRemoveComplete = 32772
End Enum

''' <summary>
''' Structures default to sequential layout, so the five points must stay in this order to match the
''' native record field by field.
''' </summary>
Public Structure MINMAXINFO
    Public Reserved As POINTAPI
    Public MaxSize As POINTAPI
    Public MaxPosition As POINTAPI
    Public MinTrackSize As POINTAPI
    Public MaxTrackSize As POINTAPI
End Structure

Public Structure MSG
    Public hwnd As IntPtr
    <MarshalAs(UnmanagedType.U4)> Public message As Integer
    <MarshalAs(UnmanagedType.U4)> Public wParam As Integer
    <MarshalAs(UnmanagedType.U4)> Public lParam As Integer
    <MarshalAs(UnmanagedType.U4)> Public time As Integer
    Public pt As POINTAPI
End Structure

Public Enum MouseActivations As Integer
    maActivate = 1
    maActivateAndEat = 2
    maNoActivate = 3
    maNoActivateAndEat = 4
End Enum

Public Enum NotificationMessages As Integer
    nmFirst = 0
    nmCustomDraw = -12
    nmNCHitTest = -14
End Enum

Public Structure OVERLAPPED
    Public Internal As Integer
    Public InternalHigh As Integer
    Public Offset As Integer
    Public OffsetHigh As Integer
    Public hEvent As Integer
End Structure

Public Structure POINTAPI
    Public x As Integer
    Public y As Integer
End Structure

Public Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

Public Enum RedrawWindowMessages As Integer
    rdwAllChildren = 128
    rdwErase = 4
    rdwEraseNow = 512
    rdwFrame = 1024
    rdwInternalPaint = 2
    rdwUpdateNow = 256
    rdwInvalidate = 1
    rdwNoChildren = 64
    rdwNoErase = 32
    rdwNoFrame = 2048
    rdwNoInternalPaint = 16
    rdwValidate = 8
End Enum

Public Enum ReflectedMessages As Integer
    ''' <summary>
    ''' Every other member is ocmBase plus an offset, e.g. ocmCommand 8465 = 8192 + 273 and
    ''' ocmNotify 8270 = 8192 + 78.
    ''' </summary>
    ocmBase = 8192
    ocmCommand = 8465
    ocmCTLColorButton = 8501
    ocmCTLColorEdit = 8499
    ocmCTLColorDialog = 8502
    ocmCTLColorListBox = 8500
    ocmCTLColorMsgBox = 8498
    ocmCTLColorScrollbar = 8503
    ocmCTLColorStatic = 8504
    ocmCTLColor = 8217
    ocmDrawItem = 8235
    ocmMeasureItem = 8236
    ocmDeleteItem = 8237
    ocmVKeyToItem = 8238
    ocmCharToItem = 8239
    ocmCompareItem = 8249
    ocmHScroll = 8468
    ocmVScroll = 8469
    ocmParentNotify = 8720
    ocmNotify = 8270
End Enum

Public Structure SYSTEM_INFO
    Public dwOemId As Integer
    Public dwPageSize As Integer
    Public lpMinimumApplicationAddress As Integer
    Public lpMaximumApplicationAddress As Integer
    Public dwActiveProcessorMask As Integer
    Public dwNumberOfProcessors As Integer
    Public dwProcessorType As Integer
    Public dwAllocationGranularity As Integer
    Public dwProcessorLevel As Short
    Public dwProcessorRevision As Short
End Structure

Public Enum SystemCommands As Integer
    scRestore = 61728
    scClose = 61536
    scMaximize = 61488
    scMinimize = 61472
End Enum

Public Enum WindowPositionModes As Integer
    hwndBottom = 1
    hwndNoTopMost = -2
    hwndTop = 0
    hwndTopMost = -1
End Enum

Public Enum WindowProperties As Integer
    gwlExStyle = -20
    gwlHInstance = -6
    gwlParentHandle = -8
    gwlID = -12
    gwlStyle = -16
    gwlUserData = -21
    gwlWndProc = -4
End Enum

Public Enum WindowShowModes As Integer
    swHide = 0
    swMaximize = 3
    swMinimize = 6
    swRestore = 9
    swShow = 5
    swShowDefault = 10
    ''' <summary>
    ''' swShowMaximized repeats the 3 of swMaximize, so both names denote the same value.
    ''' </summary>
    swShowMaximized = 3
    swShowMinimized = 2
    swShowMinNoActive = 7
    swShowNA = 8
    swShowNoActivate = 4
    swShowNormal = 1
End Enum

Public Enum WindowSizeModes As Integer
    swpDrawFrame = 32
    ''' <summary>
    ''' Some names share a value. swpDrawFrame and swpFrameChanged are both 32, and swpNoOwnerZOrder
    ''' and swpNoReposition are both 512.
    ''' </summary>
    swpFrameChanged = 32
    swpHideWindow = 128
    swpNoActivate = 16
    swpNoCopyBits = 256
    swpNoMove = 2
    swpNoOwnerZOrder = 512
    swpNoRedraw = 8
    swpNoReposition = 512
    swpNoSendChanging = 1024
    swpNoSize = 1
    swpNoZOrder = 4
    swpShowWindow = 64
End Enum

Public Enum WindowStyles As Integer
    wsActiveCaption = 1
    wsBorder = 8388608
    wsCaption = 12582912
    wsChild = 1073741824
    wsClipChildren = 33554432
    wsClipSiblings = 67108864
    wsDisabled = 134217728
    wsDialogFrame = 4194304
    wsGroup = 131072
    ''' <summary>
    ''' wsGT is wsGroup Or wsTabStop: 131072 + 65536 = 196608. Those two share their values with
    ''' wsMinimizeBox and wsMaximizeBox, so a set bit alone cannot tell which name was meant.
    ''' </summary>
    wsGT = 196608
    wsHScroll = 1048576
    wsMaximize = 16777216
    wsMaximizeBox = 65536
    wsMinimize = 536870912
    wsMinimizeBox = 131072
    wsOverLapped = 0
    ''' <summary>
    ''' The sum of the caption, system menu, thick frame and both box bits: 12582912 + 524288 +
    ''' 262144 + 131072 + 65536 = 13565952. wsTiledWindow repeats it.
    ''' </summary>
    wsOverLappedWindow = 13565952
    ''' <summary>
    ''' &amp;H80000000 sets the sign bit, so as an Integer it equals -2147483648. wsPopUpWindow adds
    ''' wsBorder and wsSysMenu: -2147483648 + 8388608 + 524288 = -2138570752.
    ''' </summary>
    wsPopUp = &H80000000
    wsPopUpWindow = -2138570752
    wsSizeBox = 262144
    wsSysMenu = 524288
    wsTabStop = 65536
    wsThickFrame = 262144
    wsTiled = 0
    wsTiledWindow = 13565952
    wsVisible = 268435456
    wsVScroll = 2097152
End Enum

Public Enum WindowStylesEx As Integer
    wsDialogModalFrame = 1
    wsNoParentNotify = 4
    wsTopMost = 8
    wsAcceptFiles = 16
    wsTransparent = 32
    wsMDIChild = 64
    wsToolWindow = 128
    wsWindowEdge = 256
    wsClientEdge = 512
    wsContextHelp = 1024
    wsRight = 4096
    wsLeft = 0
    wsRTLReading = 8192
    wsLTRReading = 0
    wsScrollbarLeft = 16384
    wsScrollbarRight = 0
    wsControlParent = 65536
    wsStaticEdge = 131072
    wsAppWindow = 262144
    ''' <summary>
    ''' Composite extended styles: 768 = wsWindowEdge 256 + wsClientEdge 512, and wsPaletteWindow
    ''' 392 = 256 + wsToolWindow 128 + wsTopMost 8. The zero members add no bit when combined.
    ''' </summary>
    wsOverlappedWindow = 768
    wsPaletteWindow = 392
    wsLayered = 524288
End Enum
End Namespace
