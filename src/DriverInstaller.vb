Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Diagnostics


<RunInstaller(True)> Public Class DriverInstaller
    Inherits System.Configuration.Install.Installer

#Region "NonUserCode"

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New Container()
    End Sub

#End Region


    ''' <summary>
    ''' Reads MESSAGE, DRIVERPATH, TIMEOUTMS and ARGUMENTS from the installer context. The message
    ''' box blocks, so the timeout only starts after the user closes it. Every exception is shown
    ''' and swallowed, so the install step is never failed from here.
    ''' </summary>
    Private Sub RunShell()
        Dim MsgString As String = ""
        Dim InstallerFile As String = ""
        Dim TimeoutMS As Integer = 0
        Dim Arguments As String = ""

        Try

            MsgString = Context.Parameters.Item("MESSAGE")
            InstallerFile = Context.Parameters.Item("DRIVERPATH")
            TimeoutMS = CType(Context.Parameters.Item("TIMEOUTMS"), Integer)
            Arguments = Context.Parameters.Item("ARGUMENTS")

            Dim Info As ProcessStartInfo = New ProcessStartInfo(InstallerFile, Arguments)
            Dim MyProcess As Process = Process.Start(Info)
            MsgBox(MsgString, MsgBoxStyle.Information, MsgString)

            ' A process still running after TIMEOUTMS ms is killed.
            If MyProcess.WaitForExit(TimeoutMS) = False Then
                ' Timed out - end the process
                MyProcess.Kill()
            End If
            MyProcess.Dispose()
        Catch ex As Exception
            MsgBox(MsgString & vbCrLf & "Failed: " & vbCrLf & ex.ToString(), MsgBoxStyle.Exclamation, MsgString)

        End Try
    End Sub

#Region "Events"

    ''' <summary>
    ''' The same program runs for Install, Commit, Rollback and Uninstall with the same parameters.
    ''' A normal install therefore starts it twice.
    ''' </summary>
    Public Overrides Sub Install(ByVal savedState As IDictionary)
        MyBase.Install(savedState) ' call the base because this solves many problems about rollbacks

        RunShell()
    End Sub

    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        MyBase.Rollback(savedState)   ' call the base because this solves many problems about rollbacks
        RunShell()
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState) ' call the base because this solves many problems about rollbacks
        RunShell()
    End Sub

    Public Overrides Sub Commit(ByVal savedState As IDictionary)
        MyBase.Commit(savedState) ' call the base because this solves many problems about rollbacks
        RunShell()
    End Sub

#End Region

End Class
