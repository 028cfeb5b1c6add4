Imports Eltero.Quantization.DorkDll

''' <summary>
''' Plays the host: each argument, or each line of standard input when there is none, goes as Conf
''' to DllMain.DoSome, and the answer is printed on a line of its own.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dll As New DllMain()
        If args.Length > 0 Then
            For Each Conf As String In args
                Console.WriteLine(dll.DoSome(Conf))
            Next
        Else
            Dim Conf As String = Console.ReadLine()
            Do While Conf IsNot Nothing
                Console.WriteLine(dll.DoSome(Conf))
                Conf = Console.ReadLine()
            Loop
        End If
    End Sub
End Module
