Module Main
    <STAThread>
    Public Sub Main()
        Dim Processor As TwainProcessor = Nothing
        Try

            Processor = New TwainProcessor

            ' Loops until ProcessInput returns False; ReadLine gives Nothing at end of input.
            While Processor.ProcessInput(Console.ReadLine)

            End While
        Finally
            Processor = Nothing
        End Try
    End Sub
End Module
