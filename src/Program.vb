''' <summary>
''' The program's start: runs one scheduled download, taken from the command line, until it is
''' stopped, and prints a status line after each attempt.
''' </summary>
Module Program

    Function Main(ByVal Args() As String) As Integer
        If Args.Length <> 7 Then
            Console.WriteLine("Usage: EDC3 WebRef UpdMin OnceDaily AddFname FileName TextFileName MinSize")
            Return 1
        End If

        Dim EDC As New EDCClass(Args(0), CInt(Args(1)), CBool(Args(2)), CBool(Args(3)), Args(4), Args(5), CInt(Args(6)), Date.Now)
        Dim Result As String

        Do
            If Date.Now >= EDC.NextTry Then
                EDC.Execute()
            End If
            ' EDCClass sets Change when an attempt has finished.
            If EDC.Change AndAlso Not EDC.Running Then
                If EDC.ErrorMsg = "" Then
                    Result = EDC.SuccessFName
                Else
                    Result = EDC.ErrorMsg
                End If
                Console.WriteLine(EDC.LastAttempt.ToString & "  " & EDC.WebRefUsed & "  " & Result & "  next try " & EDC.NextTry.ToString)
                EDC.Change = False
            End If
            Threading.Thread.Sleep(1000)
        Loop
    End Function
End Module
