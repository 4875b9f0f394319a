Module Main
    <STAThread>
    Public Sub Main()
        Dim Processor As TwainProcessor = Nothing
        Try

            Processor = New TwainProcessor

            ' Loops until ProcessInput returns False, or until the input ends (ReadLine gives Nothing).
            Dim line As String = Console.ReadLine
            While line IsNot Nothing AndAlso Processor.ProcessInput(line)
                line = Console.ReadLine
            End While
        Finally
            Processor = Nothing
        End Try
    End Sub
End Module
