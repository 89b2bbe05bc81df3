' Stand-in for the CBox host's base class of script items. The host lists each item through these
' members and runs it with executeFunction; IsActivated stands for the licence server.
Imports Bricscad.ApplicationServices

Namespace TORTERIO.CBox

    Public MustInherit Class CBoxBase
        Public MustOverride ReadOnly Property AcScriptItemName As String
        Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
        Public MustOverride ReadOnly Property AcScriptItemDescription As String
        Public MustOverride ReadOnly Property AcScriptItemGroupName As String
        Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
        Public MustOverride Function AcScriptItemDescriptionsLong() As String
        Public MustOverride ReadOnly Property ModuleLimitedToCompanies As String
        Public MustOverride ReadOnly Property DateFunctionIntroduction As String
        Public MustOverride ReadOnly Property DateFunctionLastUpdate As String
        Public MustOverride ReadOnly Property TORTERIORegAppName As String
        Public MustOverride ReadOnly Property TORTERIORegAppID As String
        Public MustOverride Function initAssembly(Path As String) As Boolean
        Public MustOverride Function executeFunction(AcadDoc As Document) As Boolean

        ''' <summary>The current UI culture's two-letter language code as the culture gives it, "de" for German.</summary>
        Public Shared ReadOnly Property LanguageCodeShort As String
            Get
                Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
            End Get
        End Property

        ''' <summary>Index into the per-language text arrays: 0 German, 1 English (every other language).</summary>
        Public Shared ReadOnly Property LanguageCodeAsInt As Integer
            Get
                Return If(LanguageCodeShort.ToUpper.StartsWith("DE"), 0, 1)
            End Get
        End Property

        ''' <summary>Module activation (licence) check. The stand-in stands for the licence server and always refuses.</summary>
        Public Function IsActivated(ItemAssembly As Reflection.Assembly) As Boolean
            Return False
        End Function
    End Class

End Namespace
