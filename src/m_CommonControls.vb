#Region "'Imports' directives"

Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' Module that holds all structures, enumeration and functions used for common controls
''' </summary>
''' <remarks></remarks>
Friend Module m_CommonControls

#Region "Flags for ExtendedStyle property of Common Controls"

    'Compile-time constants for various WindowStyle and
    'WindowStyleEx settings for the CreateWindowEx function.
    Public Const WS_BORDER As Integer = &H800000
    Public Const WS_CHILD As Integer = &H40000000
    Public Const WS_CHILDWINDOW As Integer = (WS_CHILD)
    Public Const WS_CLIPCHILDREN As Integer = &H2000000
    Public Const WS_CLIPSIBLINGS As Integer = &H4000000
    Public Const WS_DISABLED As Integer = &H8000000
    Public Const WS_GROUP As Integer = &H20000
    ''' <summary>
    ''' &amp;H80000000 sets only the top bit, so as an Integer it is negative; combine and test it
    ''' bitwise, never by sign.
    ''' </summary>
    Public Const WS_POPUP As Integer = &H80000000
    Public Const WS_SYSMENU As Integer = &H80000
    Public Const WS_TABSTOP As Integer = &H10000
    Public Const WS_VISIBLE As Integer = &H10000000
    Public Const WS_EX_APPWINDOW As Integer = &H40000
    ''' <summary>
    ''' WS_EX_CLIENTEDGE, WS_EX_DLGMODALFRAME and WS_EX_TOOLWINDOW are Long, so Or-ing them gives a
    ''' Long; their values fit in the low 16 bits, so narrowing back to Integer keeps every bit.
    ''' </summary>
    Public Const WS_EX_CLIENTEDGE As Long = &H200
    Public Const WS_EX_DLGMODALFRAME As Long = &H1&
    Public Const WS_EX_LAYERED As Integer = &H80000
    Public Const WS_EX_STATICEDGE As Integer = &H20000
    Public Const WS_EX_TOOLWINDOW As Long = &H80
    Public Const WS_EX_WINDOWEDGE As Integer = &H100
    ''' <summary>
    ''' Passed as the x argument to CreateWindowEx, this lets the system choose the window position.
    ''' </summary>
    Public Const CW_USEDEFAULT As Integer = &H80000000

#End Region

#Region "Define Constants for notify's"

    Public Const NM_FIRST As Integer = 0
    ''' <summary>
    ''' Notification codes are negative offsets from NM_FIRST and arrive in NMHDR.code;
    ''' NM_CUSTOMDRAW, for example, is 0 - 12 = -12.
    ''' </summary>
    Public Const NM_CLICK As Integer = NM_FIRST - 2
    Public Const NM_RCLICK As Integer = NM_FIRST - 5
    Public Const NM_SETFOCUS As Integer = NM_FIRST - 7
    Public Const NM_KILLFOCUS As Integer = NM_FIRST - 8
    Public Const NM_CUSTOMDRAW As Integer = NM_FIRST - 12

#End Region

#Region "Functions for custom drawing"

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Field order and the pointer-sized members mirror the native header, so the layout holds in
    ''' both 32-bit and 64-bit processes. Dim fields in a Structure are Public.
    ''' </summary>
    Public Structure NMHDR
        Dim hwndFrom As IntPtr
        Dim idFrom As IntPtr
        Public code As Integer
    End Structure
    ''' <summary>
    ''' hdr must stay the first field, so a notification pointer can be read as NMHDR first and then
    ''' as NMHEADER.
    ''' </summary>
    Public Structure NMHEADER
        Public hdr As NMHDR
        Public iItem As Integer
        Public iButton As Integer
        Public lPtrHDItem As IntPtr
    End Structure

    ' Custom draw return flags
    ' values under 0x00010000 are reserved for global custom draw values.
    ' above that are for specific controls
    Public Enum CD_ReturnFlags
        CDRF_DODEFAULT = &H0
        CDRF_NOTIFYPOSTPAINT = &H10
        CDRF_NOTIFYITEMDRAW = &H20
        CDRF_NOTIFYPOSTERASE = &H40
        CDRF_NOTIFYITEMERASE = &H80
        ' drawstage flags are designed to be ored together with the above flag;
        ' the above flag is specific to a particular stage.
        ' drawstage flags are returned at every stage.
        CDRF_NEWFONT = &H2
        CDRF_SKIPDEFAULT = &H4
        ''' <summary>
        ''' This shares &amp;H20 with CDRF_NOTIFYITEMDRAW, so converting the value back to a name
        ''' cannot tell the two apart; the draw stage decides which one is meant.
        ''' </summary>
        CDRF_NOTIFYSUBITEMDRAW = &H20 ' flags are the same, we can distinguish by context
    End Enum

    ''' <summary>
    '''enumerates the CUSTOMDRAW DrawStages
    ''' </summary>
    Public Enum CD_DrawStage
        CDDS_PREPAINT = &H1
        CDDS_POSTPAINT = &H2
        CDDS_PREERASE = &H3
        CDDS_POSTERASE = &H4
        ' the &H10000 bit means the DrawStage is for an item
        ' the &H20000 bit means the DrawStage is for a subitem
        CDDS_ITEM = &H10000
        ''' <summary>
        ''' Item stages are CDDS_ITEM Or a base stage, e.g. &amp;H10000 Or &amp;H1 = &amp;H10001. A
        ''' subitem prepaint arrives as &amp;H30001, which matches no member, so test stages with
        ''' And against CDDS_ITEM and CDDS_SUBITEM rather than by exact value.
        ''' </summary>
        CDDS_ITEMPREPAINT = &H10001
        CDDS_ITEMPOSTPAINT = &H10002
        CDDS_ITEMPREERASE = &H10003
        CDDS_ITEMPOSTERASE = &H10004
        CDDS_SUBITEM = &H20000
    End Enum

    ''' <summary>
    ''' enumerates the CUSTOMDRAW ItemStates
    ''' </summary>
    Public Enum CD_ItemState
        ''' <summary>
        ''' Each state is a single bit and several can be set at once, so test them with And.
        ''' </summary>
        CDIS_SELECTED = &H1
        CDIS_GRAYED = &H2
        CDIS_DISABLED = &H4
        CDIS_CHECKED = &H8
        CDIS_FOCUS = &H10
        CDIS_DEFAULT = &H20
        CDIS_HOT = &H40
        CDIS_MARKED = &H80
        CDIS_INDETERMINATE = &H100
    End Enum

    ''' <summary>
    ''' Contains information about a custom draw operation. 
    ''' This structure is used by the NMCUSTOMDRAW structure, 
    ''' which is the counterpart to native C++ NMHDR structure.
    ''' </summary>
    Public Structure NMCUSTOMDRAW
        ''' <summary>
        ''' Members must keep this order to match the native layout that the notification pointer is
        ''' marshaled into.
        ''' </summary>
        Public hdr As NMHDR
        Public dwDrawStage As CD_DrawStage
        Public hdc As IntPtr
        Public rc As RECT
        Public dwItemSpec As IntPtr
        Public uItemState As CD_ItemState
        Public lItemlParam As IntPtr
    End Structure

    ''' <summary>
    ''' Enumerates the possible available styles for a control that is derived from CommonControlBase class.
    ''' This is a member of the System.Windows.Forms.CreateParams.Style parameter to CreateWindowEx function.
    ''' </summary>
    Public Enum CommonControlStyles As Integer
        ''' <summary>
        ''' Places the control at the top of the parent window
        ''' </summary>
        CCS_TOP = &H1
        ''' <summary>
        ''' Default.
        ''' Does not set the y member of the new control's size and position to zero or the specified value. 
        ''' Preserves the control's x coordinate.
        ''' </summary>
        CCS_NOMOVEY = &H2
        ''' <summary>
        ''' Places the control at the bottom of the parent window
        ''' </summary>
        CCS_BOTTOM = &H3
        ''' <summary>
        ''' Default.
        ''' Does not set the x, y, cx, and cy members to zero or the specified values. 
        ''' The new control uses the width and height specified by the system metrics for the current display driver.
        ''' </summary>
        CCS_NORESIZE = &H4
        ''' <summary>
        ''' The common control places itself in the parent window.
        ''' It does not resize itself, but it does adjust its position so that it fits within the smallest rectangle that can contain the control and is a multiple of the SM_CYBORDER system metric value.
        ''' It adjusts its width to the width of the parent window's client area.
        ''' It uses the height specified by the system metrics. The control ignores any x, y, cx, and cy values specified in the structure;
        ''' therefore there is no need to specify coordinates to create the control.
        ''' </summary>
        CCS_NOPARENTALIGN = &H8
        ''' <summary>
        ''' Informs the control to retrieve the user-defined position of the toolbar and position itself accordingly.
        ''' Position information for toolbars that do not have the CCS_ADJUSTABLE style is always ignored and is not persisted by the common control.
        ''' Therefore, even if the user places the toolbar in the correct place, the toolbar will always be placed at the default location.
        ''' </summary>
        CCS_ADJUSTABLE = &H20
        ''' <summary>
        ''' Prevents a two-pixel highlight from being drawn at the top of the control.
        ''' </summary>
        CCS_NODIVIDER = &H40
        ''' <summary>
        ''' Places the control at the left of the parent window. The control is given the same height as the parent window.
        ''' </summary>
        CCS_VERT = &H80
        ''' <summary>
        ''' Places the control at the left of the parent window. The control is given the same height as the parent window.
        ''' </summary>
        CCS_LEFT = (CCS_VERT Or CCS_TOP)
        ''' <summary>
        ''' Places the control at the right of the parent window. The control is given the same height as the parent window. 
        ''' </summary>
        CCS_RIGHT = (CCS_VERT Or CCS_BOTTOM)
        ''' <summary>
        ''' Preserves the control's y coordinate but sets the x coordinate to zero.
        ''' It preserves the control's height, and uses the system metric for the control's width.
        ''' If the CCS_VERT style is set, the same actions occur with respect to the control's x coordinate instead of its y coordinate.
        ''' </summary>
        CCS_NOMOVEX = (CCS_VERT Or CCS_NOMOVEY)
    End Enum

#End Region

#Region "Enumeration and functions for border style"

    Public Enum eBorderStyleConstants
        bsNone = 0
        bsThin = 1
        bsThick = 2
    End Enum

#End Region

#Region "APIs functions used to manipulate the WindowStyleEx property"

    Public Enum GWL As Integer
        GWL_EXSTYLE = -20
    End Enum

    Public Enum SWP As Integer
        SWP_NOSIZE = &H1
        SWP_NOMOVE = &H2
        SWP_NOZORDER = &H4
        SWP_FRAMECHANGED = &H20
        SWP_NOOWNERZORDER = &H200
        SWP_NOREPOSITION = &H200
    End Enum

    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongW" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer

    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongW" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    Public Declare Function SetWindowPos Lib "user32" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean

    ''' <summary>
    ''' The W entry point is bound, so the class and window names marshal as UTF-16.
    ''' </summary>
    Public Declare Unicode Function CreateWindowEx Lib "user32" Alias "CreateWindowExW" (ByVal dwExStyle As Integer, ByVal lpClassName As String, ByVal lpWindowName As String, ByVal dwStyle As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hwndParent As IntPtr, ByVal hMenu As IntPtr, ByVal hInstance As IntPtr, ByRef lpParam As Object) As IntPtr

#End Region

#Region "Auxiliary functions used to manipulate the WindowStyleEx property"

    ''' <summary>
    ''' Sets the control's border look at run time
    ''' </summary>
    ''' <param name="lhWnd"></param>
    ''' <param name="eStyle"></param>
    ''' <remarks></remarks>
    Public Sub pvSetBorderStyle(ByVal lhWnd As IntPtr, ByVal eStyle As eBorderStyleConstants)
        ' Each style sets one edge flag and clears the other two, so at most one edge remains.
        ' Values outside the enumeration change nothing.
        Select Case eStyle
            Case eBorderStyleConstants.bsNone
                'Set a window to "no border" style:
                pvSetWinExStyle(lhWnd, GWL.GWL_EXSTYLE, 0, WS_EX_STATICEDGE Or WS_EX_WINDOWEDGE Or WS_EX_CLIENTEDGE)
            Case eBorderStyleConstants.bsThin
                pvSetWinExStyle(lhWnd, GWL.GWL_EXSTYLE, WS_EX_STATICEDGE, WS_EX_CLIENTEDGE Or WS_EX_WINDOWEDGE)
            Case eBorderStyleConstants.bsThick
                pvSetWinExStyle(lhWnd, GWL.GWL_EXSTYLE, WS_EX_CLIENTEDGE, WS_EX_STATICEDGE Or WS_EX_WINDOWEDGE)
        End Select
    End Sub

    ''' <summary>
    ''' Sets new window style
    ''' </summary>
    ''' <param name="lhWnd">Control's hWnd</param>
    ''' <param name="lType">May by one of the GWL constants</param>
    ''' <param name="lStyle">Style constant(s) you want to set</param>
    ''' <param name="lStyleNot">Style constant(s) you do not want to set</param>
    ''' <remarks></remarks>
    Private Sub pvSetWinExStyle(ByVal lhWnd As IntPtr, ByVal lType As Integer, ByVal lStyle As Integer, ByVal lStyleNot As Integer)
        'Gets a window style:
        Dim lRetVal As Integer = GetWindowLong(lhWnd, lType)
        ' Clear the unwanted bits, then add the wanted ones. Example for bsThin starting from
        ' &H300: (&H300 And Not &H300) Or &H20000 = &H20000. The frame redraws with the new style
        ' only after the SWP_FRAMECHANGED call below.
        lRetVal = (lRetVal And Not lStyleNot) Or lStyle
        'Sets a window style:
        SetWindowLong(lhWnd, lType, lRetVal)
        'Causes the control to repaint:
        SetWindowPos(lhWnd, Nothing, 0, 0, 0, 0, SWP.SWP_NOMOVE Or _
                     SWP.SWP_NOREPOSITION Or _
                     SWP.SWP_NOSIZE Or SWP.SWP_NOZORDER Or SWP.SWP_NOOWNERZORDER Or SWP.SWP_FRAMECHANGED)
    End Sub

#End Region

End Module
