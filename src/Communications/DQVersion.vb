Imports System


Namespace Communications

    ''' <summary>
    ''' Holds either the older Hi.Lo form or the newer Major.Minor.Var[.Build] form, chosen by
    ''' bIsNewType.
    ''' </summary>
    <Serializable()> Public Class DQVersion
        Implements IComparable(Of DQVersion)

#Region "Member variables"
        Public Hi As Byte = 0
        Public Lo As Byte = 0
        Public Major As Byte = 0    ' New in May 2010 - Firmware and Comm protocol versions
        Public Minor As Byte = 0    ' New in May 2010 - Firmware and Comm protocol versions
        Public Var As Byte = 0      ' New in May 2010 - Firmware and Comm protocol versions
        Public Build As Byte = 0    ' New in May 2010 - Firmware and Comm protocol versions
        Public bUsesBuild As Boolean = False ' New in May 2010 - Firmware and Comm protocol versions
        Public bIsNewType As Boolean = False ' New in May 2010 - Firmware and Comm protocol versions
#End Region

#Region "Implemented methods"

        ' Implementation for IComparable interface
        Public Function CompareTo(ByVal other As DQVersion) As Integer Implements IComparable(Of DQVersion).CompareTo
            ' Two new-type versions compare by Major, Minor, Var and Build; otherwise Hi and Lo.
            If Me.bIsNewType AndAlso other.bIsNewType Then
                Return (((CLng(Major) * 256 + Minor) * 256 + Var) * 256 + Build).CompareTo(((CLng(other.Major) * 256 + other.Minor) * 256 + other.Var) * 256 + other.Build)
            End If
            Return (Me.ToInteger() - other.ToInteger())
        End Function

#End Region

#Region "Version specific functions"

        Public Overrides Function ToString() As String
            ' Returns the hi/lo versions as a string (ie. 2.14)
            ' Format is aa.bb where aa is the hi version and bb is the lo version
            Dim s As String = ("")

            If bIsNewType = True Then
                ' Uses the same all-zero rule as IsValid.
                If ((Major = 0) And (Minor = 0) And (Var = 0) And (Build = 0)) Then
                    s = "?.??"
                Else
                    ' No padding: 1.2.3, with ".Build" added only when bUsesBuild is set.
                    s = Format(Major, "##0") & "." & Format(Minor, "##0") & "." & Format(Var, "##0")
                    If bUsesBuild = True Then
                        s = s + "." + Format(Build, "##0")
                    End If
                End If
            Else
                If ((Hi = 0) And (Lo = 0)) Then
                    s = "?.??"
                Else
                    ' Lo is padded to two digits: Hi 2, Lo 14 gives "2.14", and Lo 5 gives "2.05".
                    s = Format(Hi, "##0") & "." & Format(Lo, "#00")
                End If
            End If
            Return s
        End Function

        Public Function ToInteger() As Integer
            ' Example: 2.14 gives 2*256+14 = 526.
            Return (Convert.ToInt32(Hi) * 256) + Convert.ToInt32(Lo)
        End Function

        Public Function IsValid() As Boolean
            If bIsNewType = True Then
                If ((Major = 0) And (Minor = 0) And (Var = 0) And (Build = 0)) Then
                    Return False
                End If
            Else
                If ((Hi = 0) And (Lo = 0)) Then
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#Region "Class-wide Variable"
        Public Enum ByteOrder As Integer
            BigEndian = 0
            LittleEndian = 1 'Charger electronics are LittleEndian
        End Enum
#End Region

#Region "New Constructors"
        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Integer)
            ' Out-of-range values become 255.255. In range, 526 gives Hi 2, Lo 14.
            If (value > &HFFFF) Or (value < 0) Then
                ' Overflow
                Hi = &HFF
                Lo = &HFF
            Else
                ' Valid size
                Hi = CByte(value \ 256)
                Lo = CByte(value Mod 256)
            End If
        End Sub

        Public Sub New(ByVal hiVer As Byte, ByVal loVer As Byte)
            Hi = hiVer
            Lo = loVer
        End Sub

        ''' <summary>
        ''' A part outside 0 to 255 is left at 0, not clamped.
        ''' </summary>
        Public Sub New(ByVal nMaj As Integer, ByVal nMin As Integer, ByVal nVar As Integer)
            If nMaj >= 0 And nMaj <= 255 Then
                Major = Convert.ToByte(nMaj)
            End If

            If nMin >= 0 And nMin <= 255 Then
                Minor = Convert.ToByte(nMin)
            End If

            If nVar >= 0 And nVar <= 255 Then
                Var = Convert.ToByte(nVar)
            End If

            bUsesBuild = False
            bIsNewType = True
        End Sub

        Public Sub New(ByVal nMaj As Integer, ByVal nMin As Integer, ByVal nVar As Integer, ByVal nBld As Integer)
            If nMaj >= 0 And nMaj <= 255 Then
                Major = Convert.ToByte(nMaj)
            End If

            If nMin >= 0 And nMin <= 255 Then
                Minor = Convert.ToByte(nMin)
            End If

            If nVar >= 0 And nVar <= 255 Then
                Var = Convert.ToByte(nVar)
            End If

            If nBld >= 0 And nBld <= 255 Then
                Build = Convert.ToByte(nBld)
            End If

            bUsesBuild = True
            bIsNewType = True
        End Sub


        Public Sub New(ByVal value As String)
            ' notice the value comes in through here in the form aa.bb a is the primary and b is the secondary
            ' Saturates into range
            Dim result As String() = value.Split(New Char() {"."c}, System.StringSplitOptions.RemoveEmptyEntries)
            ' Needs exactly two non-empty parts, so "2..14" is accepted. Anything else leaves the
            ' version 0.0, which is invalid. A non-numeric part makes CInt throw.
            If result.Length = 2 Then
                Hi = CByte(Utilities.Saturate(CInt(result(0)), 0, 255))
                Lo = CByte(Utilities.Saturate(CInt(result(1)), 0, 255))
            End If
        End Sub
#End Region
    End Class


End Namespace
