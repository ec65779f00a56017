' Does the Media Center page's part: creates one dvdcollection.collection and, for each line of
' standard input, calls the method that the line names, by name as the page does through COM,
' with the tab-separated arguments that follow it, and prints what comes back.
Public Class Example

    Public Shared Sub Main()
        Dim objCollection As New dvdcollection.collection()
        Dim strLine As String = Console.ReadLine()
        While strLine IsNot Nothing
            Dim aryParts As String() = strLine.Split(ControlChars.Tab)
            Dim aryArguments As Object() = aryParts.Skip(1).Cast(Of Object)().ToArray()
            Try
                Console.WriteLine(aryParts(0) & ": " & CStr(CallByName(objCollection, aryParts(0), CallType.Method, aryArguments)))
            Catch ex As Exception
                Console.WriteLine(aryParts(0) & ": error: " & If(ex.InnerException, ex).Message)
            End Try
            strLine = Console.ReadLine()
        End While
    End Sub

End Class
