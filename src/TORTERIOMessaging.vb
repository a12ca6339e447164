Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>
    ''' Writes each message as one line to standard output, with the exception's message where one is given.
    ''' </summary>
    Public Module TORTERIOMessaging

        Public Enum MsgTypes
            Err
            Exception__Error__Warning__Info__Success
        End Enum

        Public Sub MessageAdd2(ByVal Message As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowDialog As Boolean, ByVal Owner As Object)
            If Ex Is Nothing Then
                Console.WriteLine(MsgType.ToString() & ": " & Message)
            Else
                Console.WriteLine(MsgType.ToString() & ": " & Message & " (" & Ex.Message & ")")
            End If
        End Sub

    End Module

End Namespace
