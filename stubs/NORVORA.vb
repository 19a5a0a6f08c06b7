' Stand-in for the host's NORVORA library, which can't be had: only the members the plug-in uses.
' The host's dialogue and log are stood in for by writing to standard error.
Imports System.Runtime.CompilerServices

Namespace NORVORA
    Public Module EnumerationExtensions
        ''' <summary>The code that an enum value carries in its Description attribute.</summary>
        <Extension>
        Public Function GetStringReference(Value As [Enum]) As String
            Return Value.GetType.GetField(Value.ToString).GetCustomAttribute(Of DescriptionAttribute)?.Description
        End Function
    End Module

    Namespace J2Errors
        Public Class myAppException
            Inherits Exception

            Public Sub New(Message As String)
                MyBase.New(Message)
            End Sub
        End Class
    End Namespace

    Public Module J2Dialogue
        Public Enum DialogueIcon
            [Error]
        End Enum

        Public Sub ErrorMsg(Message As String, Title As String, Owner As IWin32Window, Icon As DialogueIcon)
            Console.Error.WriteLine(Message)
        End Sub
    End Module

    Public Module J2Logs
        Public Sub LogError(ex As Exception, Owner As IWin32Window, ErrorNumber As Integer)
            Console.Error.WriteLine(ex)
        End Sub
    End Module
End Namespace
