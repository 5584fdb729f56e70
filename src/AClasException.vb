Namespace Global.Utilities

    Public Class AClasException
        Inherits Exception

        Sub New(message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Builds the message as the code, a colon and its description, so 316 gives "316: The
        ''' printer refused the operator's login"; the tests look for the code digits in Message.
        ''' </summary>
        Sub New(code As Integer)
            MyBase.New(code & ": " & Describe(code))
        End Sub

        Private Shared Function Describe(code As Integer) As String
            Select Case code
                Case 200
                    Return "Operator ID must be from 1 to 20"
                Case 201
                    Return "Operator password is longer than 4 characters"
                Case 316
                    Return "The printer refused the operator's login"
                ' Codes with no case here still keep their number at the start of the message.
                Case Else
                    Return "Unknown error"
            End Select
        End Function

    End Class

End Namespace
