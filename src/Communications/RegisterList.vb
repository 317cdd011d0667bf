' A Register pairs an address with a value, both -1 by default, and RegisterList collects them for
' the protocol's read and write calls. FindAddress returns the first match or a new Register(-1,
' -1) that is not in the list.
Imports System
Imports System.Collections.Generic


Namespace Communications

#Region "Register"

    Public Class Register
        Implements IComparable(Of Register)

#Region "Member variables"

        Public address As Integer
        Public value As Integer

#End Region

#Region "Register Specific Functions"

        Public Function CompareTo(ByVal other As Register) As Integer Implements IComparable(Of Register).CompareTo
            ' Ordering by address difference lets List.Sort put registers in ascending address
            ' order.
            Return (address - other.address)
        End Function

#End Region

#Region "Constructors"

        Public Sub New(Optional ByVal regAddress As Integer = -1, Optional ByVal regValue As Integer = -1)
            address = regAddress
            value = regValue
        End Sub

#End Region

    End Class

#End Region

#Region "RegisterList"

    Public Class RegisterList
        Inherits List(Of Register)

#Region "Register List Specific Functions"

        Public Function FindAddress(ByVal regAddress As Integer) As Register
            Dim reg As Register

            For Each reg In Me
                If reg.address = regAddress Then
                    Return reg
                End If
            Next

            Return New Register(-1, -1)
        End Function

        Public Overloads Sub Add(ByVal address As Integer, Optional ByVal value As Integer = -1)
            ' Adds a new Register, whose value defaults to -1 when only the address is given.
            Add(New Register(address, value))
        End Sub

#End Region

#Region "Constructors"

        Public Sub New()
        End Sub

#End Region

    End Class

#End Region

End Namespace
