' Stand-in for the maker's shared library (namespace NORVORA), which can't be had: a small working
' replacement with only the members that the plug-in calls, written from its callers.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace NORVORA

    Public Module StringExtensions
        <Extension>
        Public Function StartsWithAny(value As String, comparisonType As StringComparison, prefixes As String()) As Boolean
            Return prefixes.Any(Function(prefix) value.StartsWith(prefix, comparisonType))
        End Function

        <Extension>
        Public Function ToStringUTF8(bytes As Byte()) As String
            Return Encoding.UTF8.GetString(bytes)
        End Function
    End Module

    ''' <summary>
    ''' Base of the settings that the host shows in a property grid; it adds nothing to their XML.
    ''' </summary>
    Public Class myPropertyGridPropertiesClass
    End Class

    Public Class CommonEnumsAndConstants
        Public Enum enumLogType
            [Error]
            Warning
        End Enum
    End Class

End Namespace

Namespace NORVORA.J2
    ''' <summary>
    ''' The byte that goes on the wire for an enum value.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class ByteReference
        Inherits Attribute

        Public Sub New(value As Byte)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Byte
    End Class
End Namespace

Namespace NORVORA.J2Errors
    Public Class myAppException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Module ExceptionExtensions
        ''' <summary>
        ''' The message of the exception and of each inner one, a line each.
        ''' </summary>
        <Extension>
        Public Function GetFullErrorMessage(ex As Exception) As String
            Dim messages As New List(Of String)
            Do While ex IsNot Nothing
                messages.Add(ex.Message)
                ex = ex.InnerException
            Loop
            Return String.Join(Environment.NewLine, messages)
        End Function
    End Module
End Namespace

Namespace NORVORA.IBSPI
    ''' <summary>
    ''' The host's event log, handed in by the host.
    ''' </summary>
    Public Interface ILogToEventViewer
        Sub LogErrorToEventViewer(oException As Exception)
        Sub LogInfoToEventViewer(strMessage As String)
    End Interface
End Namespace
