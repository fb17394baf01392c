' Plays the program that uses the classes: it reads a file of calls, one a line, and makes them
' late-bound, as a COM caller would.
'   CreateObject|ProgId       makes the object that the lines after it call
'   Method|arg|arg...         calls Method on that object, each argument passed as a string
Module Program
    Sub Main(ByVal args() As String)
        Dim obj As Object = Nothing
        For Each line As String In IO.File.ReadAllLines(args(0))
            If line.Trim() = "" Then Continue For
            Dim parts() As String = Split(line, "|")
            Try
                If parts(0) = "CreateObject" Then
                    obj = CreateObject(parts(1))
                    Console.WriteLine("CreateObject: " & TypeName(obj))
                Else
                    Dim callArgs(UBound(parts) - 1) As Object
                    Array.Copy(parts, 1, callArgs, 0, callArgs.Length)
                    Console.WriteLine(parts(0) & ": " & CStr(CallByName(obj, parts(0), CallType.Method, callArgs)))
                End If
            Catch ex As Exception
                Console.WriteLine(parts(0) & ": error " & Err.Number & ": " & ex.Message)
            End Try
        Next
    End Sub
End Module
