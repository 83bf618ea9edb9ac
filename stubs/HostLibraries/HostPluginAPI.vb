' Stand-in for the host's plug-in API: J2BasePI, the interfaces and event arguments through which
' the host loads a plug-in, keeps its settings and asks the user questions for it, and IBSPI, the
' interfaces of a plug-in that acts on a transaction before it is tendered.
Namespace J2BasePI

    Public Module App_Library
        Public Enum enumPluginSettingsType
            General
        End Enum
    End Module

    Public Interface iJ2BasePI
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(sender As iJ2BasePI, e As PluginSettingsEventArgs)

    Public Interface iJ2BaseSettingsPI
        Event SettingsAction As PluginSettingsEventHandler
    End Interface

    ''' <summary>A request to the host to get or save one named setting of a plug-in.</summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            [Get]
            Save
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        ''' <summary>The setting as the host keeps it; on Get, empty when nothing was saved.</summary>
        Public Property SettingValue As String
    End Class

    Public Interface iAskQuestion
        Event AskQuestion(sender As iJ2BasePI, e As PluginAskQuestionEventArgs)
    End Interface

    ''' <summary>A yes or no question the host puts to the user; Result holds the answer.</summary>
    Public Class PluginAskQuestionEventArgs
        Inherits EventArgs

        Public Sub New(question As String)
            Me.Question = question
        End Sub

        Public ReadOnly Property Question As String
        Public Property Result As DialogResult = DialogResult.None
    End Class

End Namespace

Namespace IBSPI

    Public Interface IIBSPI
        ReadOnly Property Name As String
    End Interface

    Public Interface IPreTendered
        Sub PerTendered(ByRef Transaction As IBS_DAL.Transaction2)
    End Interface

End Namespace
