Option Explicit On
Option Strict On

Namespace Communications
''' <summary>
''' Base for register access over a port. Each instance creates its own PortMaster unless Port is
''' replaced. Dispose does not dispose Port.
''' </summary>
Public MustInherit Class AbstractProtocol
    Implements IDisposable

    Protected Sub New(ByVal derivedClassName As String)
        log = New ErrorLog(derivedClassName)
    End Sub

    Protected log As ErrorLog
    ''' <summary>
    ''' This object is also the lock used by Request and GetStatus. Replacing it while a request is
    ''' running makes new calls lock a different object.
    ''' </summary>
    Public Port As AbstractPort = New PortMaster()

    ''' <summary>
    ''' The register list is passed ByRef so the call can fill it in place or replace it.
    ''' </summary>
    Public MustOverride Function ReadRegisters(ByVal slave As Integer, ByRef registers As RegisterList) As Integer
    Public MustOverride Function WriteRegisters(ByVal slave As Integer, ByRef registers As RegisterList) As Integer

#Region " IDisposable Support "
    '	Do not change or add Overridable to these methods.
    '	Put cleanup code in Dispose(ByVal disposing As Boolean).
    Private disposedValue As Boolean = False		' To detect redundant calls

    Protected Overridable Sub FreeUnmanagedResources()
        '   Free the object's unmanaged resources
    End Sub
    Protected Overridable Sub FreeSharedUnmanagedResources()
        '   Free the class's shared unmanaged resources
    End Sub
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                '   free other state (managed objects)
                FreeUnmanagedResources()
            End If

            '   free your own state (unmanaged objects)
            FreeSharedUnmanagedResources()
        End If
        Me.disposedValue = True
    End Sub

    '	This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        '	Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
