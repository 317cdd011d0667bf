' Maps numeric charging-algorithm IDs to descriptive text through one lazily created shared
' instance. Field initializers build the ID table and an empty dictionary before the constructor
' body runs. Init then copies the table into the dictionary, and GetInfo reads from it. Because
' the constructor is Protected, outside callers reach the instance through GetSingleton.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Diagnostics

Namespace Communications

  Public Class AlgoIdent
    ''' <summary>
    ''' Holds an ID and its text only long enough for Init to load them into the dictionary.
    ''' </summary>
    Private Structure InfoAlgo
      Friend Sub New(ByVal nID As Integer, ByVal info As String)

        nAlgID = nID
        strInfo = info

      End Sub
      Public nAlgID As Integer
      Public strInfo As String
    End Structure
    Protected Sub New()
      Init()
    End Sub

#Region " Implementation "
    ''' <summary>
    ''' Dictionary.Add throws on a repeated key, and the exception is traced and skipped, so the
    ''' first text for an ID is kept. If a derived class called Init a second time, every entry
    ''' would be skipped this way.
    ''' </summary>
    Protected Sub Init()
      Dim pair As InfoAlgo
      For Each pair In AlgorithmIdentification
        Try
          pairs.Add(pair.nAlgID, pair.strInfo)
        Catch ex As Exception
          Trace.WriteLine(ex.Message)
        End Try
      Next
    End Sub
    ''' <summary>
    ''' Created on the first GetSingleton call and shared by every later caller.
    ''' </summary>
    Private Shared singleton As AlgoIdent
    Private pairs As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' The bound 45 gives 46 elements, matching the 46 initializers. Entry 999 maps to an empty
    ''' text, so GetInfo(999) returns that text and not the fallback message.
    ''' </summary>
    Private AlgorithmIdentification() As InfoAlgo = New InfoAlgo(45) {New InfoAlgo(1, "Trojan T105"), _
                                    New InfoAlgo(2, "Trojan T105 tapped"), _
                                    New InfoAlgo(3, "Trojan T105 const power"), _
                                    New InfoAlgo(4, "US Battery Flooded"), _
                                    New InfoAlgo(5, "Trojan 30XHS"), _
                                    New InfoAlgo(6, "Deka 8G31 Gel"), _
                                    New InfoAlgo(7, "Trojan J305 const power"), _
                                    New InfoAlgo(8, "Concorde 10xAh AGM"), _
                                    New InfoAlgo(11, "Generic 225Ah const power"), _
                                    New InfoAlgo(12, "Exide Gel"), _
                                    New InfoAlgo(13, "Trojan 30XHS; DC/GEM dV/dt"), _
                                    New InfoAlgo(14, "DEKA 8G31 gel; DC/GEM dV/dt"), _
                                    New InfoAlgo(15, "DEKA 8G31 gel; DC/GEM PRC"), _
                                    New InfoAlgo(21, "Exide Flooded"), _
                                    New InfoAlgo(23, "Fleetline/Hartwell const power"), _
                                    New InfoAlgo(24, "DEKA High Cap. gel; DC/GEM dV/dt"), _
                                    New InfoAlgo(25, "DEKA High Cap. gel; DC/GEM PRC"), _
                                    New InfoAlgo(26, "Deka 8GGC2 Gel"), _
                                    New InfoAlgo(27, "Crown CR-325"), _
                                    New InfoAlgo(32, "DEKA EV31; DC/GEM dV/dt"), _
                                    New InfoAlgo(35, "Concorde 2xxAh AGM"), _
                                    New InfoAlgo(36, "Electrovaya Li-Ion"), _
                                    New InfoAlgo(37, "Trojan T105 42V const power"), _
                                    New InfoAlgo(38, "Trojan T1275 113%"), _
                                    New InfoAlgo(39, "Electrovaya Li-Ion"), _
                                    New InfoAlgo(41, "Crown CR395"), _
                                    New InfoAlgo(42, "Discover 80-150Ah AGM"), _
                                    New InfoAlgo(43, "Discover 200-400Ah AGM"), _
                                    New InfoAlgo(44, "Deka 8GGC2 Gel, 60V w/ 72"), _
                                    New InfoAlgo(45, "13.7V Unregulated Power Supply"), _
                                    New InfoAlgo(46, "Northfield Lab 95-cell LTC/GAIA Li-Ion"), _
                                    New InfoAlgo(51, "Exide 180Ah gel"), _
                                    New InfoAlgo(52, "Exide 105Ah gel"), _
                                    New InfoAlgo(53, "Saphion Li-Ion XP"), _
                                    New InfoAlgo(62, "Trojan 100Ah flooded dV/dt"), _
                                    New InfoAlgo(71, "Generic 170Ah flooded const power"), _
                                    New InfoAlgo(72, "Generic 300Ah flooded const power"), _
                                    New InfoAlgo(73, "Generic 400Ah flooded const power"), _
                                    New InfoAlgo(79, "EnergyCS 18 x 12V 250V for Q216"), _
                                    New InfoAlgo(87, "40-80Ah AGM"), _
                                    New InfoAlgo(93, "Trojan T1275 fixed finish"), _
                                    New InfoAlgo(99, "Start V 1.312 to 2.48 Vpc (2.25-4.25)"), _
                                    New InfoAlgo(122, "Allcell 60s 15Ah for Q216"), _
                                    New InfoAlgo(918, "Software Test"), _
                                    New InfoAlgo(1111, "CST Test"), _
                                    New InfoAlgo(999, "")}

    ''' <summary>
    ''' The first call constructs the instance, which also runs Init; later calls return the same
    ''' object without rebuilding the dictionary.
    ''' </summary>
    Public Shared Function GetSingleton() As AlgoIdent
      If singleton Is Nothing Then
        singleton = New AlgoIdent
      End If
      Return singleton
    End Function

    ''' <summary>
    ''' A known ID returns its text; for example, GetInfo(5) returns "Trojan 30XHS". An unknown ID
    ''' such as 9 returns "No info for this algorithm".
    ''' </summary>
    Public Function GetInfo(ByVal nID As Integer) As String
      Dim strResult As String = ""
      Try
        ' On a miss, TryGetValue overwrites strResult with Nothing, which is why the fallback text
        ' is assigned afterwards and not used as the initial value.
        If False = pairs.TryGetValue(nID, strResult) Then
          strResult = "No info for this algorithm"
        End If
      Catch ex As Exception
        Trace.WriteLine(ex.Message)
      End Try
      Return strResult
    End Function
#End Region

  End Class

End Namespace
