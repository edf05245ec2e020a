Public Class TextProcessing

    ''' <summary>
    ''' Call this right after the failing call. GetLastWin32Error reads the error saved by the most
    ''' recent P/Invoke declared with SetLastError, and any later such call replaces it. If anything
    ''' throws, the result is an empty string.
    ''' </summary>
    Friend Function ResultOfAPICall(ByRef FunctionName As String) As String

        REM Provides an explanation if an error occurred during an API call.

        REM The routine uses the GetLastWin32Error() function and the
        REM FormatMessage() API function.

        Dim BytesReturned As Integer

        Dim ErrorCode As Integer

        Dim ErrorMessage As String

        Try

            REM Allow space for the terminating null character:

            ErrorMessage = New [String](ControlChars.NullChar, 129)

            REM Get a system defined error description.

            ErrorCode = System.Runtime.InteropServices.Marshal.GetLastWin32Error()

            REM Get the error message.

            BytesReturned = DebuggingDeclarations.FormatMessage( _
                DebuggingDeclarations.FORMAT_MESSAGE_FROM_SYSTEM, _
                 0, ErrorCode, 0, _
                ErrorMessage, _
                128, 0)

            REM Remove the terminating CR and LF

            If BytesReturned > 2 Then ErrorMessage = ErrorMessage.Remove(BytesReturned - 2, 2)

            ErrorMessage = ControlChars.CrLf & FunctionName & ControlChars.CrLf & _
                "Result = " & ErrorMessage & ControlChars.CrLf

            ResultOfAPICall = ErrorMessage


        Catch ex As Exception

            ResultOfAPICall = ""

        End Try

    End Function
End Class
