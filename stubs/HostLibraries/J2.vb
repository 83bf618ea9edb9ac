' Stand-in for the maker's helper library J2: XML serialisation, the exception the host shows to
' the user, and small extensions.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Namespace J2

    Public Module Serialization
        Public Function SerializeToXElement(Of T)(obj As T) As XElement
            Dim document As New XDocument
            Using writer = document.CreateWriter()
                Call New XmlSerializer(GetType(T)).Serialize(writer, obj)
            End Using
            Return document.Root
        End Function
    End Module

    Public Module Extensions
        <Extension>
        Public Function EqualsAny(Of T)(value As T, ParamArray values As T()) As Boolean
            Return values.Contains(value)
        End Function

        ''' <summary>True when every bit of flag is set in value.</summary>
        <Extension>
        Public Function BitTest(value As Integer, flag As Integer) As Boolean
            Return (value And flag) = flag
        End Function

        <Extension>
        Public Function NumRound(value As Decimal, places As Integer) As Decimal
            Return Math.Round(value, places, MidpointRounding.AwayFromZero)
        End Function

        <Extension>
        Public Function LastWriteTime(assembly As Assembly) As Date
            Return File.GetLastWriteTime(assembly.Location)
        End Function

        <Extension>
        Public Function AssemblyVersion(assembly As Assembly) As Version
            Return assembly.GetName().Version
        End Function
    End Module

End Namespace

Namespace J2.J2Errors
    ''' <summary>An error whose message the host shows to the user as it is.</summary>
    Public Class myAppException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
