' Describes charger algorithm slots and lists of them, where a slot counts as usable only when its
' Id passes IsValid. AlgorithmSlotList counts the valid slots and finds the selected slot or a
' slot by Id. On a miss it returns a new invalid slot with Slot -1 and Id 0 rather than Nothing,
' so callers can test IsValid directly. That placeholder is not in the list, so changes made to it
' are not kept.
Imports System
Imports System.Collections.Generic

Namespace Communications

#Region "AlgorithmSlot"

    Public Class AlgorithmSlot

#Region "Member Methods"

        Public Slot As Integer
        Public Id As Integer
        Public Ver As DQVersion
        Public Selected As Boolean = False

        Public ReadOnly Property IsValid() As Boolean
            Get
                Dim bResult As Boolean = False

                ' Ids 0, 999, &HFFFF and any negative value fall into empty Case branches and
                ' leave bResult False; any other Id is valid, so 5 passes and -1 fails.
                Select Case Id
                    Case 0
                    Case 999
                    Case &HFFFF
                    Case Is < 0
                    Case Else
                        bResult = True
                End Select

                Return bResult
            End Get
        End Property

        Public Overrides Function ToString() As String
            If IsValid Then
                ' For Id 12 with a version that prints as 2.14, this yields AlgId12-v2.14.
                Return "AlgId" & Id & "-v" & Ver.ToString()
            Else
                Return "????"
            End If
        End Function

        Public Sub New(Optional ByVal algSlot As Integer = -1, Optional ByVal algId As Integer = 0, Optional ByVal algVersion As DQVersion = Nothing, Optional ByVal algSelected As Boolean = False)
            Slot = algSlot
            Id = algId
            ' This constructor never leaves Ver as Nothing, so ToString never meets a Nothing Ver
            ' on slots built here.
            If algVersion Is Nothing Then
                Ver = New DQVersion
            Else
                Ver = algVersion
            End If
            Selected = algSelected
        End Sub

#End Region

    End Class

#End Region

#Region "AlgorithmSlotList"

    Public Class AlgorithmSlotList
        Inherits List(Of AlgorithmSlot)

#Region "Member Methods"

        Public ReadOnly Property NumberOfValidAlgorithms() As Integer
            Get
                Dim nResult As Integer = 0
                Dim alg As AlgorithmSlot
                For Each alg In Me
                    If alg.IsValid Then nResult = nResult + 1
                Next
                Return nResult
            End Get
        End Property

        Public Function Selected() As AlgorithmSlot
            Dim alg As AlgorithmSlot

            ' If several slots are flagged, only the first one in list order is returned.
            For Each alg In Me
                If alg.Selected Then
                    Return alg
                End If
            Next
            Return New AlgorithmSlot(-1, 0, Nothing, False)
        End Function

        Public Function FindId(ByVal algId As Integer) As AlgorithmSlot
            Dim alg As AlgorithmSlot

            For Each alg In Me
                If alg.Id = algId Then
                    Return alg
                End If
            Next

            Return New AlgorithmSlot(-1, 0, Nothing, False)
        End Function

        Public Sub New()
        End Sub

#End Region

    End Class

#End Region

End Namespace
