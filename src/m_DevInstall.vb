' Reads the modem device-interface class through SetupAPI, either collecting each enumerated
' device's friendly name, hardware ID, instance ID and two driver registry values into a MyModem
' array, or requesting an enable or disable state change for each device in the set.
' GetModemsListFromClsid and EnableDisableModems share one sequence: convert
' GUID_DEVINTERFACE_MODEM with IIDFromString, open a device info set with SetupDiGetClassDevs,
' walk it by index with SetupDiEnumDeviceInfo until ERROR_NO_MORE_ITEMS, then destroy the set.
' GetModemAttached searches an array filled by GetModemsListFromClsid, reading it from index 1
' onward.
#Region "'Imports' directives"

Imports System.Runtime.InteropServices

#End Region

Friend Module m_DevInstall

    Public Const GUID_DEVINTERFACE_MODEM As String = "{2C7089AA-2E0E-11D1-B114-00C04FC2AAE4}"
    Public Const GUID_DEVINTERFACE_COMPORT As String = "{86E0D1E0-8089-11D0-9CE4-08003E301F73}"
    Public Const GUID_DEVINTERFACE_SERENUM_BUS_ENUMERATOR As String = "{4D36E978-E325-11CE-BFC1-08002BE10318}"

    ' Initialized, successful result.
    Private Const NOERROR As Integer = 0
    ' Function operation indicators & constants.
    Private Const S_OK As Integer = 0                                ' Generic Success code
    ''' <summary>
    ''' Compared against the IntPtr returned by SetupDiGetClassDevs and SetupDiOpenDevRegKey to
    ''' detect a failed open.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const ERROR_INSUFFICIENT_BUFFER As Long = 122&
    Private Const ERROR_NO_MORE_ITEMS As Integer = 259
    ''' <summary>
    ''' DIF_PROPERTYCHANGE goes into SP_PROPCHANGE_PARAMS.ClassInstallHeader.InstallFunction, which
    ''' tells SetupDiChangeState to apply the StateChange value (DICS_ENABLE or DICS_DISABLE).
    ''' </summary>
    Public Const DIF_PROPERTYCHANGE As Integer = &H12
    Public Const DICS_ENABLE As Integer = &H1
    Public Const DICS_DISABLE As Integer = &H2
    Public Const DICS_FLAG_GLOBAL As Integer = &H1
    Public Const DIREG_DRV As Integer = &H2
    Public Const DIGCF_PRESENT As Integer = &H2
    Public Const DIGCF_ALLCLASSES As Integer = &H4
    ''' <summary>
    ''' Only DIGCF_PROFILE and DIGCF_DEVICEINTERFACE are used below; DIGCF_PRESENT is not passed, so
    ''' the device set is not limited to devices currently present.
    ''' </summary>
    Public Const DIGCF_PROFILE As Integer = &H8
    Public Const DIGCF_DEVICEINTERFACE As Integer = &H10&
    Public Const SPDRP_HARDWAREID As Integer = &H1&
    Public Const SPDRP_FRIENDLYNAME As Integer = &HC&

    ''' <summary>
    ''' Returns NOERROR (0) when the braced GUID string parses into lpiid; both callers stop on any
    ''' other result.
    ''' </summary>
    Public Declare Unicode Function IIDFromString Lib "ole32.dll" (ByVal lpsz As String, ByRef lpiid As System.Guid) As Integer

    Public Declare Function SetupDiCallClassInstaller Lib "setupapi.dll" (ByVal InstallFunction As Integer, ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA) As Boolean

    Public Declare Function SetupDiChangeState Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA) As Boolean

    Public Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr) As Boolean

    Public Declare Function SetupDiEnumDeviceInfo Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByVal MemberIndex As Integer, ByRef DeviceInfoData As SP_DEVINFO_DATA) As Boolean

    Public Declare Unicode Function SetupDiGetClassDevs Lib "setupapi.dll" Alias "SetupDiGetClassDevsW" (ByRef ClassGuid As System.Guid, <MarshalAs(UnmanagedType.LPWStr)> ByVal Enumerator As String, ByVal hWndParent As IntPtr, ByVal flags As Integer) As IntPtr

    ''' <summary>
    ''' Because Declare functions record the Win32 last error, Err.LastDllError read right after a
    ''' failing call tells ERROR_INSUFFICIENT_BUFFER apart from other failures.
    ''' </summary>
    Public Declare Unicode Function SetupDiGetDeviceInstanceId Lib "setupapi.dll" Alias "SetupDiGetDeviceInstanceIdW" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal DeviceInstanceId As String, ByVal DeviceInstanceIdSize As Integer, Optional ByRef RequiredSize As Integer = 0) As Boolean

    Public Declare Unicode Function SetupDiGetDeviceRegistryProperty Lib "setupapi.dll" Alias "SetupDiGetDeviceRegistryPropertyW" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal iProperty As Integer, ByRef PropertyRegDataType As Integer, ByVal PropertyBuffer As String, ByVal PropertyBufferSize As Integer, ByRef RequiredSize As Integer) As Boolean

    Public Declare Function SetupDiOpenDevRegKey Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal Scope As Integer, ByVal HwProfile As Integer, ByVal KeyType As Integer, ByVal samDesired As Integer) As IntPtr

    Public Declare Unicode Function SetupDiSetClassInstallParams Lib "setupapi.dll" Alias "SetupDiSetClassInstallParamsW" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByRef ClassInstallParams As SP_PROPCHANGE_PARAMS, ByVal ClassInstallParamsSize As Integer) As Boolean

    Public Structure SP_CLASSINSTALL_HEADER
        Dim cbSize As Integer
        Dim InstallFunction As Integer
    End Structure

    ' SetUp Class Device Install (DeviceInfoData) - SDK
    Public Structure SP_DEVINFO_DATA
        ''' <summary>
        ''' Must hold Marshal.SizeOf of the structure before SetupDiEnumDeviceInfo is called;
        ''' Reserved is pointer sized, so the size differs between 32-bit and 64-bit processes and
        ''' is computed at run time.
        ''' </summary>
        Dim cbSize As Integer
        Dim ClassGuid As Guid
        Dim DevInst As Integer     ' DEVINST handle
        Dim Reserved As UIntPtr
    End Structure


    ''' <summary>
    ''' The header comes first so the whole structure can be passed as class install parameters; its
    ''' size is passed separately to SetupDiSetClassInstallParams.
    ''' </summary>
    Public Structure SP_PROPCHANGE_PARAMS
        Dim ClassInstallHeader As SP_CLASSINSTALL_HEADER
        Dim StateChange As Integer
        Dim Scope As Integer
        Dim HwProfile As Integer
    End Structure


#Region "A very similar structure is used elsewhere apart of this module"

    Public Structure MyModem
        Dim FriendlyName As String
        Dim InstanceID As String
        Dim HardwareId As String
        Dim AttachedTo As String
        Dim InfSection As String
    End Structure

#End Region

#Region "A very common function used to return the installed modems without information if is enable or disabled"

    ''' <summary>
    ''' Appends one MyModem per enumerated device after the array's current upper bound, so
    ''' ModemList must already be an array (UBound of Nothing raises an error); a caller starting
    ''' with a single element at index 0 gets devices from index 1, which is where GetModemAttached
    ''' starts reading.
    ''' </summary>
    Public Sub GetModemsListFromClsid(ByRef ModemList() As MyModem)

        Dim Success As Boolean
        Dim lResult As Integer
        Dim hDevInfo As IntPtr
        Dim hDevRegKey As IntPtr

        Dim MyGUID As System.Guid = Nothing
        Dim DeviceInfoData As SP_DEVINFO_DATA

        Dim FriendlyName As String
        Dim InstanceID As String
        Dim HardwareId As String
        Dim InfSection As String
        Dim AttachedTo As String
        Dim LenB As Integer
        Dim Index As Integer
        Dim StrGUID As String = GUID_DEVINTERFACE_MODEM

        ' Validate CLSID and turn it into a GUID.
        lResult = IIDFromString(StrGUID, MyGUID)

        If (lResult <> NOERROR) Then Exit Sub

        ' Get the first device in the set of devices with the given CLSID
        StrGUID = vbNullString
        ' StrGUID was reset to vbNullString so no enumerator filter is passed; the GUID selects
        ' the device interface class.
        hDevInfo = SetupDiGetClassDevs(MyGUID, StrGUID, IntPtr.Zero, DIGCF_PROFILE Or DIGCF_DEVICEINTERFACE)

        If (hDevInfo = INVALID_HANDLE_VALUE) Then Exit Sub

        Index = 0

        ' Set once before the loop; each SetupDiEnumDeviceInfo call overwrites the rest of
        ' DeviceInfoData for the device at Index.
        DeviceInfoData.cbSize = Marshal.SizeOf(DeviceInfoData)

        Do
            ' If no more devices, quit.
            Success = SetupDiEnumDeviceInfo(hDevInfo, Index, DeviceInfoData)
            ' Only the ERROR_NO_MORE_ITEMS failure ends the loop; any other outcome still appends
            ' an entry.
            If ((Success = False) And (Err.LastDllError = ERROR_NO_MORE_ITEMS)) Then Exit Do

            ReDim Preserve ModemList(UBound(ModemList) + 1)

            With ModemList(UBound(ModemList))

                FriendlyName = ""
                ' First call passes a zero-size buffer only to learn the required size in bytes
                ' through LenB.
                Success = SetupDiGetDeviceRegistryProperty(hDevInfo, DeviceInfoData, SPDRP_FRIENDLYNAME, 0&, FriendlyName, 0, LenB)

                If Not Success And (Err.LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
                    ' LenB is a byte count but StrDup makes LenB characters, twice the bytes
                    ' needed; for example "Modem" reports 12 bytes (five characters plus
                    ' terminator), gets a 12-character buffer, and is cut back to "Modem" at the
                    ' first Chr(0).
                    FriendlyName = StrDup(LenB, Chr(0))
                    SetupDiGetDeviceRegistryProperty(hDevInfo, DeviceInfoData, SPDRP_FRIENDLYNAME, 0&, FriendlyName, LenB, 0)
                    If InStr(FriendlyName, Chr(0)) > 0 Then
                        FriendlyName = Left(FriendlyName, InStr(FriendlyName, Chr(0)) - 1)
                    End If
                End If
                .FriendlyName = FriendlyName

                HardwareId = ""
                ' The hardware ID property can hold several null-separated strings; truncating at
                ' the first Chr(0) keeps only the first ID.
                Success = SetupDiGetDeviceRegistryProperty(hDevInfo, DeviceInfoData, SPDRP_HARDWAREID, 0&, HardwareId, 0, LenB)
                If Not Success And (Err.LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
                    HardwareId = StrDup(LenB, Chr(0))
                    SetupDiGetDeviceRegistryProperty(hDevInfo, DeviceInfoData, SPDRP_HARDWAREID, 0&, HardwareId, LenB, 0)
                    If InStr(HardwareId, Chr(0)) > 0 Then
                        HardwareId = Left(HardwareId, InStr(HardwareId, Chr(0)) - 1)
                    End If
                End If
                .HardwareId = HardwareId

                InstanceID = ""
                ' Here RequiredSize counts characters, so a buffer of LenB characters fits
                ' exactly.
                Success = SetupDiGetDeviceInstanceId(hDevInfo, DeviceInfoData, InstanceID, 0, LenB)
                If Not Success And (Err.LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
                    InstanceID = StrDup(LenB, Chr(0))
                    SetupDiGetDeviceInstanceId(hDevInfo, DeviceInfoData, InstanceID, LenB, 0)
                    If InStr(InstanceID, Chr(0)) > 0 Then
                        InstanceID = Left(InstanceID, InStr(InstanceID, Chr(0)) - 1)
                    End If
                End If
                .InstanceID = InstanceID

                'get com port from where to find key.
                AttachedTo = ""
                InfSection = ""

                ' Opens the device's driver (DIREG_DRV) key with global scope; AttachedTo and
                ' InfSection stay empty if it can't be opened.
                hDevRegKey = SetupDiOpenDevRegKey(hDevInfo, DeviceInfoData, DICS_FLAG_GLOBAL, 0, DIREG_DRV, &H1)

                If (hDevRegKey <> INVALID_HANDLE_VALUE) Then
                    ' The key is accessible; look for the AttachedTo and InfSection values.
                    AttachedTo = GetRegValue(hDevRegKey, "", "AttachedTo", "", False, False)
                    InfSection = GetRegValue(hDevRegKey, "", "InfSection", "", False, False)

                    ' GetRegValue leaves the handle open, so it is closed here, once per device.
                    RegCloseKey(hDevRegKey)
                End If

                .AttachedTo = AttachedTo
                .InfSection = InfSection
                ' Index advances only inside the loop body, so each device is read exactly once in
                ' enumeration order.
                Index = Index + 1

            End With ' ModemList(UBound(ModemList))
        Loop

        ' Releases the device info set opened by SetupDiGetClassDevs; no early exit occurs between
        ' the two calls.
        SetupDiDestroyDeviceInfoList(hDevInfo)

    End Sub

#End Region

#Region "A very specific function to return a device located at a specific index location"

    ''' <summary>
    ''' Returns the FriendlyName of a modem whose AttachedTo matches, compared case-insensitively;
    ''' HardwareId takes priority over InfSection, and either one, when given, picks an exact match
    ''' or else falls back to the first port match.
    ''' </summary>
    Public Function GetModemAttached(ByRef ModemList() As MyModem, ByVal AttachedTo As String, Optional HardwareId As String = "", Optional InfSection As String = "") As String
        Dim Index As Integer
        Dim ModemAttached As String = ""

        ' Index 0 is treated as unused, so an array holding only that element yields an empty
        ' string.
        If UBound(ModemList) < 1 Then Return ModemAttached

        For Index = 1 To UBound(ModemList)
            With ModemList(Index)
                If Not UCase(.AttachedTo) = UCase(AttachedTo) Then Continue For
                If Len(HardwareId) > 0 Then
                    If UCase(.HardwareId) = UCase(HardwareId) Then
                        ModemAttached = .FriendlyName
                        Exit For
                    Else
                        ' Fallback example: two modems on COM1 with hardware IDs A and B,
                        ' searching for B; the first pass stores A's name, the second finds B,
                        ' overwrites it and exits.
                        If Len(ModemAttached) = 0 Then
                            ModemAttached = .FriendlyName
                        End If
                    End If
                ElseIf Len(InfSection) > 0 Then
                    If UCase(.InfSection) = UCase(InfSection) Then
                        ModemAttached = .FriendlyName
                        Exit For
                    Else
                        If Len(ModemAttached) = 0 Then
                            ModemAttached = .FriendlyName
                        End If
                    End If
                Else
                    ' With neither HardwareId nor InfSection supplied, the first modem on the port
                    ' wins.
                    ModemAttached = .FriendlyName
                    Exit For
                End If
            End With
        Next

        Return ModemAttached
    End Function

#End Region

#Region "Main function to enable or disable all modems"

    ''' <summary>
    ''' Function used to enable or disable all modem attached to COM port.
    ''' </summary>
    ''' <param name="enable">If True is passed to the function the modem change state is enable. Disable if False is passed.</param>
    ''' <remarks></remarks>
    Public Sub EnableDisableModems(ByVal enable As Boolean)

        Dim Success As Boolean
        Dim lResult As Integer
        Dim hDevInfo As IntPtr
        Dim Index As Integer
        Dim DeviceInfoData As SP_DEVINFO_DATA
        Dim PropChangeParams As SP_PROPCHANGE_PARAMS
        Dim MyGUID As System.Guid = Nothing
        Dim LenB As Integer
        Dim FriendlyName As String
        Dim StrGUID As String = GUID_DEVINTERFACE_MODEM

        ' Validate CLSID and turn it into a GUID.
        lResult = IIDFromString(StrGUID, MyGUID)

        If (lResult <> NOERROR) Then
            AddLog("  Calling IIDFromString... Failed: " & RaiseAPIErrorByNumber(lResult))
            Exit Sub
        End If

        AddLog("  Calling IIDFromString(GUID_DEVINTERFACE_MODEM)... Done.")

        ' Get the first device in the set of devices with the given CLSID
        StrGUID = vbNullString
        ' Same device set query as GetModemsListFromClsid, so both routines see the same devices
        ' in the same order.
        hDevInfo = SetupDiGetClassDevs(MyGUID, StrGUID, IntPtr.Zero, DIGCF_PROFILE Or DIGCF_DEVICEINTERFACE)

        If (hDevInfo = INVALID_HANDLE_VALUE) Then
            AddLog("  Calling SetupDiGetClassDevs... Failed: " & RaiseAPIErrorByNumber(Err.LastDllError))
            Exit Sub
        End If

        AddLog("  Calling SetupDiGetClassDevs... Done.")

        Index = 0
        DeviceInfoData.cbSize = Marshal.SizeOf(DeviceInfoData)

        Do
            ' If no more devices, quit.
            Success = SetupDiEnumDeviceInfo(hDevInfo, Index, DeviceInfoData)

            If ((Success = False) And (Err.LastDllError = ERROR_NO_MORE_ITEMS)) Then
                Exit Do
            Else

                ' The name lookup runs only for a successful enumeration and only feeds the log;
                ' the state change below is attempted whether or not it succeeded.
                If Success Then
                    FriendlyName = ""
                    Success = SetupDiGetDeviceRegistryProperty(hDevInfo, DeviceInfoData, SPDRP_FRIENDLYNAME, 0&, FriendlyName, 0, LenB)
                    If Not Success And (Err.LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
                        FriendlyName = StrDup(LenB, Chr(0))
                        SetupDiGetDeviceRegistryProperty(hDevInfo, DeviceInfoData, SPDRP_FRIENDLYNAME, 0&, FriendlyName, LenB, 0)
                        If InStr(FriendlyName, Chr(0)) > 0 Then
                            FriendlyName = Left(FriendlyName, InStr(FriendlyName, Chr(0)) - 1)
                        End If
                    End If
                    AddLog("    " & FriendlyName)
                End If

                ' All fields are reassigned before each use; HwProfile is never set and stays
                ' zero.
                PropChangeParams.ClassInstallHeader.cbSize = Marshal.SizeOf(PropChangeParams.ClassInstallHeader)
                PropChangeParams.ClassInstallHeader.InstallFunction = DIF_PROPERTYCHANGE
                PropChangeParams.Scope = DICS_FLAG_GLOBAL

                If enable Then
                    PropChangeParams.StateChange = DICS_ENABLE
                Else
                    PropChangeParams.StateChange = DICS_DISABLE
                End If

                ' The parameters must be attached to the device before SetupDiChangeState, which
                ' reads them to decide whether to enable or disable it; a failure here skips the
                ' state change.
                If SetupDiSetClassInstallParams(hDevInfo, DeviceInfoData, PropChangeParams, Marshal.SizeOf(PropChangeParams)) Then
                    AddLog("      Calling SetupDiSetClassInstallParams... Done.")
                    If SetupDiChangeState(hDevInfo, DeviceInfoData) Then
                        AddLog("      Calling SetupDiChangeState... Done.")
                    Else
                        AddLog("      Calling Calling SetupDiChangeState... Failed: " & RaiseAPIErrorByNumber(Err.LastDllError))
                    End If
                Else
                    AddLog("      Calling SetupDiSetClassInstallParams... Failed: " & RaiseAPIErrorByNumber(Err.LastDllError))
                End If
            End If

            ' Incremented on every pass, including failures, so a device that fails is not
            ' retried.
            Index = Index + 1

        Loop

        ' Destruction is attempted even when individual devices failed, and its result is logged.
        If SetupDiDestroyDeviceInfoList(hDevInfo) Then
            AddLog("  Calling SetupDiDestroyDeviceInfoList... Done.")
        Else
            AddLog("  Calling SetupDiDestroyDeviceInfoList... Failed: " & RaiseAPIErrorByNumber(Err.LastDllError))
        End If

    End Sub

#End Region

End Module
