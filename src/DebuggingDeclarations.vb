Imports System.Runtime.InteropServices

''' <summary>
''' kernel32 FormatMessage, which TextProcessing.ResultOfAPICall uses to describe an API error.
''' </summary>
Friend Module DebuggingDeclarations

    Public Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000

    ''' <summary>
    ''' The caller's String is the buffer: a Unicode String is passed pinned, so the text lands in it.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, EntryPoint:="FormatMessageW", SetLastError:=True)> _
    Public Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As Integer, _
        ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, _
        ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    End Function

End Module
