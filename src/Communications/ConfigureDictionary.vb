' A string-to-string dictionary whose ToString writes each pair as key=value followed by a comma,
' so a=1 and b=2 give a=1,b=2, with a trailing comma; an empty dictionary gives an empty string.
Imports System
Imports System.IO
Imports System.Collections.Generic


Namespace Communications

    Public Class ConfigureDictionary
        Inherits Dictionary(Of String, String)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function ToString() As String

            Dim sw As New StringWriter

            Dim kvp As KeyValuePair(Of String, String)
            For Each kvp In Me
                sw.Write("{0}={1},", kvp.Key, kvp.Value)
            Next

            Return sw.ToString

        End Function

    End Class

End Namespace
