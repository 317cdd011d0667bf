Imports System.IO
Imports Xunit

Public Class ExampleTests

    <Fact>
    Public Sub Example_PrintsTheStatusThenProgramsTheFile()
        Using s As New StandIn()
            Dim output As New StringWriter
            Dim console As TextWriter = System.Console.Out
            ' Console output is captured and then restored in Finally, so a throwing Main does not
            ' leave later tests writing into this buffer.
            System.Console.SetOut(output)
            Dim exitCode As Integer
            Try
                exitCode = Example.Main({"DQCOM-XXFTSTAND1", "example.enc"})
            Finally
                System.Console.SetOut(console)
            End Try
            Dim text As String = output.ToString()
            Assert.Equal(0, exitCode)
            ' The status lines come before the programming progress and the result.
            Assert.StartsWith("Serial Number: 123456.12345X123456789", text)
            Assert.Contains("5 - Trojan 30XHS", text)
            Assert.Contains("Progress: 100%", text)
            Assert.EndsWith("Result: Success" & Environment.NewLine, text)
            Assert.Equal(77, s.Quiq().GetStatus().AlgorithmList.Selected().Id)
        End Using
    End Sub
End Class
