' Stand-in for the maker's helper library NORVORA: the exception the host shows to the user, the
' log, and extensions on exceptions, strings and XML elements.
Imports System.Runtime.CompilerServices

Namespace NORVORA.J2Errors
    ''' <summary>An error whose message the host shows to the user as it is.</summary>
    Public Class myAppException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace

Namespace NORVORA.J2Logs
    Public Module modLog
        ''' <summary>Writes an information entry, with its event id, to the log (Trace).</summary>
        Public Sub WriteInfoToEventLog(text As String, eventId As Integer)
            Trace.TraceInformation("[{0}] {1}", eventId, text)
        End Sub
    End Module
End Namespace

Namespace NORVORA
    Public Module ErrorsExtensions
        ''' <summary>The exception's message, then those of its inner exceptions when asked for.</summary>
        <Extension>
        Public Function GetFullErrorMessage(ex As Exception, includeInnerExceptions As Boolean) As String
            Dim message = ex.Message
            If includeInnerExceptions AndAlso ex.InnerException IsNot Nothing Then message &= Environment.NewLine & ex.InnerException.GetFullErrorMessage(True)
            Return message
        End Function
    End Module

    Public Module StringExtensions
        <Extension>
        Public Function IsNullOrEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function
    End Module

    Public Module XElementExtensions
        ''' <summary>A copy of the element with every namespace taken off its elements and attributes.</summary>
        <Extension>
        Public Function CleanUpNS(element As XElement) As XElement
            Return New XElement(element.Name.LocalName,
                                element.Attributes.Where(Function(a) Not a.IsNamespaceDeclaration).Select(Function(a) New XAttribute(a.Name.LocalName, a.Value)),
                                element.Nodes.Select(Function(n) If(TypeOf n Is XElement, CleanUpNS(DirectCast(n, XElement)), n)))
        End Function
    End Module
End Namespace
