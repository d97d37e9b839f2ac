''' <summary>
''' Builds a summary of the local Windows machine. It queries WMI for the operating system caption,
''' install date, physical memory and licensing state, and reads the processor architecture and
''' build string from the registry. SysInfo_GetWindowsInfo joins these parts into one
''' semicolon-separated string and stores it in p_SysInfo, so the WMI and registry work runs only
''' while that cache is empty. The WMI helpers use On Error Resume Next, so a failed query leaves
''' their default values instead of throwing.
''' </summary>
Module modSysInfo
    ''' <summary>
    ''' Cached combined result; an empty string means it has not been built yet.
    ''' </summary>
    Private p_SysInfo As String = ""


    Public Function SysInfo_GetRam() As String
        On Error Resume Next
        Dim strComputer = "."
        Dim RAM1 As Long
        Dim objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2") 'En este caso el ordenador es tu propio ordenador, es la manera de indicarle que consulte tu maquina
        Dim collection = objWMIService.ExecQuery("Select * from Win32_ComputerSystem")
        For Each Item In collection
            ' If the query returns more than one instance, the last one's value is kept.
            RAM1 = Item.TotalPhysicalMemory
        Next

        SysInfo_GetRam = Format(RAM1 / 1024 / 1024 / 1024, "##0.00") & " GB"

        ' Example: 536870912 bytes gives "0.50 GB", Val reads 0.5, which is below 1, so the text
        ' becomes "512.00 mB".
        If Val(SysInfo_GetRam) < 1 Then
            SysInfo_GetRam = Format(RAM1 / 1024 / 1024, "##0.00") & " mB"
        End If

        objWMIService = Nothing
    End Function
    ''' <summary>
    ''' Install_Date is ByRef and receives the install date after SWbemDateTime converts the WMI
    ''' datetime string into a date.
    ''' </summary>
    Public Function SysInfo_WindowsCaption(Optional ByRef Install_Date As String = "") As String
        On Error Resume Next

        Dim Instal_Resultado As String = ""
        Dim strComputer As String = "."
        Dim dtmInstallDate
        Dim objDateTime = CreateObject("WbemScripting.SWbemDateTime")
        Dim objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
        Dim colItems = objWMIService.ExecQuery("Select * from Win32_OperatingSystem")
        Dim objItem

        For Each objItem In colItems
            Instal_Resultado = objItem.Caption
            objDateTime.Value = objItem.InstallDate
            dtmInstallDate = objDateTime.GetVarDate
            Install_Date = dtmInstallDate
        Next

        objDateTime = Nothing
        ' If the architecture is neither x86 nor AMD64, the suffix is empty and the result ends
        ' with a trailing space.
        Return Instal_Resultado & " " & SysInfo_GetsType()
    End Function

    Private Function SysInfo_GetsType()
        On Error Resume Next
        Dim Resultado As String = ""

        Dim objShell = CreateObject("WScript.Shell")
        Dim Architecture = objShell.RegRead("HKLM\SYSTEM\CurrentControlSet\Control\Session Manager\Environment\PROCESSOR_ARCHITECTURE")
        If Architecture = "x86" Then
            Resultado = "32 bit"
        ElseIf Architecture = "AMD64" Then
            Resultado = "64 bit"
        End If
        Return Resultado
    End Function
    Public Function SysInfo_GetWindowsActive() As String
        On Error Resume Next
        Dim retVal As String = "Unactive"
        Dim tmp
        Dim licenseCount As Integer


        Dim strComputer = "."
        Dim objWMIService = GetObject("winmgmts:\\" & strComputer & "\root\CIMV2")
        Dim colSettings = objWMIService.ExecQuery("SELECT PartialProductKey FROM SoftwareLicensingProduct WHERE ApplicationID = '55c92734-d682-4d71-983e-d6ec3f16059f' And LicenseStatus = 1")
        licenseCount = 0

        For Each objItem In colSettings
            tmp = "SoftwareLicensingProduct instance [PartialProductKey]: " & objItem.PartialProductKey
            licenseCount = licenseCount + 1
        Next
        objWMIService = Nothing
        colSettings = Nothing
        ' Only rows matching both the ApplicationID and LicenseStatus = 1 are counted, and one
        ' such row is enough to report Active.
        If licenseCount > 0 Then retVal = "Active"

        Return retVal
    End Function


    Public Function SysInfo_GetWindowsInfo() As String
        If p_SysInfo = "" Then

            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            ' A missing BuildLab value yields an empty build part instead of an exception.
            Dim BuildType As String = key.GetValue("BuildLab", "").ToString
            key.Close()

            ' Passing a literal discards the install date, so only the caption and architecture
            ' are used here.
            p_SysInfo = SysInfo_WindowsCaption("") & _
                ";" & SysInfo_GetRam() & _
                ";" & SysInfo_GetWindowsActive() & _
                ";" & BuildType
        End If

        Return p_SysInfo
    End Function

End Module
