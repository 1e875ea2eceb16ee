Imports System.Configuration.Install

Imports System.Diagnostics
Imports System.Runtime.InteropServices

<System.ComponentModel.RunInstallerAttribute(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    'Installer 覆写 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Installer 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Installer 設計工具所需的程序
    '可以用 Installer 設計工具進行修改。請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Public Sub New()
        MyBase.New()

        '檢查 Installer 元件中是否含有 InitializeComponent 呼叫
        InitializeComponent()

    End Sub

    'The Uninstall method will be called when the application is uninstalled.
    '* Override the Install method to create your own installation.
    Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)

        MyBase.Install(stateSaver)

        Dim OsVersion As String
        Dim OsPatch As String

        OsVersion = GetWinVersion()

        ' Only "6.00" and "5.01" are matched; any other version installs nothing.
        If OsVersion = "6.00" Then
            ''Skip
        ElseIf OsVersion = "5.01" Then
            OsPatch = System.Environment.OSVersion.ServicePack

            ' Exact string match, so any other service pack text, empty included, leads to the
            ' prompt instead of a direct install.
            If OsPatch <> "Service Pack 2" AndAlso OsPatch <> "Service Pack 3" Then
                If MsgBox("The sub-display driver only supports Windows XP Service Pack 2 or above. Please upgrade your Windows XP to Service Pack 2 or above." & vbCrLf & vbCrLf & " Do you want to install sub-display driver now ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    MsgBox("After Installed Please restart your PC .")
                    ' Shell returns without waiting, so the restart notice is shown before the
                    ' script has run.
                    Shell("C:\VS_dirver\install_SubDSP.bat", AppWinStyle.MinimizedFocus)
                End If
            Else
                MsgBox("After Installed Please restart your PC .")
                Shell("C:\VS_dirver\install_SubDSP.bat", AppWinStyle.MinimizedFocus)
            End If
        End If
    End Sub

    Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)

        MyBase.Uninstall(savedState)
    End Sub


    Protected Overrides Sub OnBeforeUninstall(ByVal savedState As _
      System.Collections.IDictionary)

        Dim myProcessArray() As Process
        myProcessArray = Process.GetProcessesByName("BRIVERIA uFOTO File Sync")
        ' Only the first matching process is killed; with none running nothing is killed.
        If myProcessArray.Length Then
            myProcessArray(0).Kill()
            myProcessArray(0).WaitForExit()
        End If

        Dim OsVersion As String

        OsVersion = GetWinVersion()

        ' Every version except "6.00" runs the uninstaller.
        If OsVersion = "6.00" Then
            'Skip
        Else
            'Skip VISTA
            Shell("C:\VS_dirver\drvuninstall.exe", AppWinStyle.MinimizedFocus)
            MsgBox("After Uninstalled Please restart your PC .")
        End If
        ' Called last, so BeforeUninstall handlers run after the process kill and the driver
        ' uninstall.
        MyBase.OnBeforeUninstall(savedState)

    End Sub

    Private Declare Function GetVersion Lib "kernel32" () As Long
    ''' <summary>
    ''' Returns major.minor as text with two decimals after a dot, whatever the regional settings.
    ''' The low word of GetVersion holds the major version in its low byte and the minor in its high
    ''' byte, so 0x0105 (261) gives 5 + 1/100 = "5.01" and 0x0006 gives "6.00".
    ''' </summary>
    Public Function GetWinVersion() As String

        '**************************************************************
        '*模組名稱:GetWinVersion
        '*目的:取得系統版本資訊
        '*傳回值:函式--系統版本資訊
        '**************************************************************

        Dim lngVersion As Long 'API返回值
        Dim lngRet As Long

        '獲得API返回值
        lngVersion = GetVersion()
        '獲得主版本號與次版本號
        lngRet = lngVersion And 65535 '與運算，65535是雙位元組所能表示的最大數
        '賦值
        GetWinVersion = ((lngRet Mod 256) + (lngRet \ 256) / 100).ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
        '傳回函式值

    End Function

End Class
