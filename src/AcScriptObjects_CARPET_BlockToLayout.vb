' Registers a script item that opens a dialog for building layouts from block insertions, and
' defines two data holders used with that dialog. The localized properties supply the item's name,
' description and group, and the company filter restricts who gets the item. executeFunction
' checks module activation and then calls Main. Main locks the document, opens a transaction and
' shows the single shared form, reusing it across calls. It fills in the form and then releases
' the transaction and the lock in reverse order. myLayout and Carpet hold template layout sizes
' and block insertion data, and their ComponentModel attributes give display names and read-only
' state for designers such as a property grid.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports CBoxToolsCAD
Imports TORTERIO.CBox.CBoxBase
Imports CBoxToolsGUI
Imports TORTERIO.TORTERIOBricsCADExtensions
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System.ComponentModel

''' <summary>
''' Only instance fields take part in serialization; the shared dialog field below is not instance
''' state, so it is never serialized with an item.
''' </summary>
<Serializable>
Public Class AcScriptObjects_CARPET_BlockToLayout
    Inherits CBoxBase

    ''' <summary>
    ''' Holds one dialog for the whole application domain, shared by every instance of this item;
    ''' Main creates a new one when this is Nothing or the previous form was disposed after the user
    ''' closed it.
    ''' </summary>
    Private Shared pAppForm As F_CARPET_BlockToLayout = Nothing
    Public Sub New()
        ' These assign the backing fields of the read-only auto-properties TORTERIORegAppName and
        ' TORTERIORegAppID declared below, which have no setter of their own; executeFunction's
        ' activation message reads the name back.
        _TORTERIORegAppName = "CBox_Advanced"
        _TORTERIORegAppID = "5930"
    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The short language code is upper-cased before the prefix test, so "de" and "De" both
            ' select German, and every other code falls back to English; the same test is used
            ' throughout the class.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layouterstellung für Block-Einfügungen, von Vorlage-Layouts passendes Layout importieren."
            Else
                Return "Layout creation for Block-Insertions, import matching layout from template."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Puts the group name and a line break in front of the same text that the item
                ' name returns.
                Return AcScriptItemGroupName & ": " + vbNewLine +
                    "Layouterstellung für Block-Einfügungen, von Vorlage-Layouts passendes Layout importieren."
            Else
                Return AcScriptItemGroupName & ": " + vbNewLine +
                    "Layout creation for Block-Insertions, import matching layout from template."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group label is looked up in a CBoxConstants table by the integer language code,
            ' not by the short code used elsewhere.
            Return CBoxConstants.CBoxGroupName_USERSPECCARPET(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always reports enabled; whether the function actually runs is decided later by the
            ' activation check in executeFunction.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layouterstellung für Block-Einfügungen, von Vorlage-Layouts passendes Layout importieren."
            Else
                Return "Layout creation for Block-Insertions, import matching layout from template."
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the long help text in the selected language and always ends it with a line break.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String

        Dim ItemDescriptionLong As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ItemDescriptionLong = "Für jede (selektierte) Blockeinfügung wird das kleinst mögliche Layout aus einer Liste von Layouts (aus Vorlage) gesucht und importiert, welches zu der jeweiligen Blockeinfügung passt. In diesem wird ein Ansichtsfenster generiert, das die Blockeinfügung dann zeigt."
            ItemDescriptionLong += vbNewLine
        Else
            ItemDescriptionLong = "For each block-insertion in modelspace the best matching layout will be searched (from a template) and then inserted. A viewport will be created and the view shows exactly the block-insertion."
            ItemDescriptionLong += vbNewLine
        End If

        Return ItemDescriptionLong

    End Function


    ''' <summary>
    ''' The returned list holds two entries: an exact name and a prefix entry ending in '*'.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            '*****************************************************************************************************
            'Limitations for companies here:
            'Possible values: a comma separated list of company names,
            'a name ending with '*' stands for all companies beginning with that text.
            '*****************************************************************************************************
            Return "CARPET,TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-12-04"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-12-04"
        End Get
    End Property

    ''' <summary>
    ''' Has no setter; its value comes only from the backing field assigned in the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String

    Public Overrides ReadOnly Property TORTERIORegAppID As String

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean

        Dim ret As Boolean = False

        Try
            ret = True
        Catch ex As Exception

        End Try

        Return ret

    End Function
    ''' <summary>
    ''' Entry point called by the host; it returns False when the module is not activated or when
    ''' Main fails or throws.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean


        Dim ret As Boolean = True

        ' Activation is checked against the assembly that contains this class, so the check
        ' follows this module's DLL rather than the caller's.
        If Me.IsActivated(Reflection.Assembly.GetExecutingAssembly) Then

            Try

                ' Main's own result is passed through, and any exception that escapes Main becomes
                ' a generic warning plus False.
                ret = Main(AcadDoc)

            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Unbekannter Fehler aufgetreten.", Nothing, TORTERIOMessaging.MsgTypes.MtWarning)
                Else
                    MessageAdd2("Unknown exception.", Nothing, TORTERIOMessaging.MsgTypes.MtWarning)
                End If


                ret = False
            End Try

        Else

            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Names both the registered application and the assembly so the user can tell
                ' which module lacks activation.
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.MtWarning)
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.MtWarning)
            End If

            ret = False

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Opens or reuses the dialog, hands it the block data and the current drawing's file name, and
    ''' returns True only if no exception occurred along the way.
    ''' </summary>
    Public Function Main(ByRef AcadDoc As Document) As Boolean

        Dim res As Boolean = False

        Dim tBlockRefList As SortedList(Of String, Carpet) = New SortedList(Of String, Carpet)
        Dim AcadLockDocument As DocumentLock = Nothing
        Dim tTransaction As Transaction = Nothing
        ' The database is read before the Try, so a Nothing document throws here, outside this
        ' method's handler, and ends up in executeFunction's catch.
        Dim tDB As Teigha.DatabaseServices.Database = AcadDoc.Database

        Try

            ' The lock is taken before the transaction and released after it in Finally, so the
            ' transaction never outlives the lock.
            AcadLockDocument = AcadDoc.LockDocument
            tTransaction = tDB.TransactionManager.StartTransaction()

            ' IsDisposed covers a form the user has closed; without it, Main would try to show a
            ' disposed form.
            If (pAppForm Is Nothing) OrElse (pAppForm.IsDisposed = True) Then
                pAppForm = New F_CARPET_BlockToLayout
            End If
            ' Only a hidden form is shown again, while a form that is already visible is just
            ' raised, so repeated calls never open a second window.
            If Not pAppForm.Visible Then
                Bricscad.ApplicationServices.Application.ShowModelessDialog(pAppForm)
            End If
            pAppForm.BringToFront()

            If tBlockRefList.Count > 0 Then
                For Each tBlRef In tBlockRefList
                    ' A block's name is preferred as its list label, and blocks with an empty name
                    ' appear under their ID text instead.
                    If tBlRef.Value.Name.Length > 0 Then
                        pAppForm.LB_Blocks.Items.Add(tBlRef.Value.Name)
                    Else
                        pAppForm.LB_Blocks.Items.Add(tBlRef.Value.ID)
                    End If

                Next

                ' The form keeps the same SortedList object, keyed by string, so it can find a
                ' Carpet from a selected entry.
                pAppForm.tBlockRefList = tBlockRefList
            End If


            ' GetFileName drops the folder part, so a document named "plans\floor.dwg" shows as
            ' "floor.dwg".
            pAppForm.TB_Current.Text = System.IO.Path.GetFileName(AcadDoc.Name)


            res = True

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The exception text is reported unchanged, whichever language is active.
                MessageAdd2(ex.Message, Nothing, TORTERIOMessaging.MsgTypes.MtWarning)
            Else
                MessageAdd2(ex.Message, Nothing, TORTERIOMessaging.MsgTypes.MtWarning)
            End If


            res = False
        Finally
            ' The transaction is disposed without Commit, so nothing done in it is kept. The null
            ' checks cover a failure in LockDocument or StartTransaction before either object was
            ' assigned.
            If Not tTransaction Is Nothing Then tTransaction.Dispose()
            tTransaction = Nothing
            If Not AcadLockDocument Is Nothing Then AcadLockDocument.Dispose()
            AcadLockDocument = Nothing
        End Try


        Return res

    End Function

    ''' <summary>
    ''' Describes one template layout: viewport height and width, paper height and width, viewport
    ''' and paper scale, paper units, a validity flag and an optional list of names.
    ''' </summary>
    Friend Class myLayout
        Private pName As String
        Private pHeight As Double
        Private pWidth As Double
        Private pPaperHeight As Double
        Private pPaperWidth As Double
        Private pPaperScale As Double
        Private pPaperUnits As String
        Private pVPScale As Double
        Private pValid As Boolean

        Private pFrozen As List(Of String)

        ''' <summary>
        ''' Frozen may stay Nothing, so readers of Frozen must allow for that.
        ''' </summary>
        Public Sub New(ByVal Name As String,
                       ByVal Height As Double,
                       ByVal Width As Double,
                       ByVal PaperHeight As Double,
                       ByVal PaperWidth As Double,
                       ByVal VPScale As Double,
                       ByVal Valid As Boolean,
                       Optional PaperScale As Double = 1,
                       Optional PaperUnits As String = "",
                       Optional Frozen As List(Of String) = Nothing
                       )

            ' The constructor stores every argument as given; unlike the Name setter, it does not
            ' trim the name.
            pName = Name
            pHeight = Height
            pWidth = Width
            pPaperHeight = PaperHeight
            pPaperWidth = PaperWidth
            pPaperScale = PaperScale
            pPaperUnits = PaperUnits
            pVPScale = VPScale
            pValid = Valid
            pFrozen = Frozen


        End Sub

        ''' <summary>
        ''' ReadOnly(True) only blocks editing in designers that honour the attribute; code can
        ''' still assign through the setter.
        ''' </summary>
        <Description("Ansichtsfenster Breite"),
        DisplayName("Ansichtsfenster Breite"),
        [ReadOnly](True)>
        Public Property Width() As Double
            Get
                Return pWidth
            End Get
            Set(nWidth As Double)
                pWidth = nWidth
            End Set
        End Property


        <Description("Ansichtsfenster Höhe"),
        DisplayName("Ansichtsfenster Höhe"),
        [ReadOnly](True)>
        Public Property Height() As Double
            Get
                Return pHeight
            End Get
            Set(nHeight As Double)
                pHeight = nHeight
            End Set
        End Property

        <Description("Name des Layouts"),
        DisplayName("Layout Name"),
        [ReadOnly](True)>
        Public Property Name() As String
            Get
                Return pName
            End Get
            Set(tname As String)
                ' Trimming means that " A3 " is stored as "A3", and assigning Nothing throws a
                ' NullReferenceException.
                pName = tname.Trim
            End Set
        End Property


        <Description("Papier Höhe"),
        DisplayName("PapierHöhe"),
        [ReadOnly](True)>
        Public Property PaperHeight() As Double
            Get
                Return pPaperHeight
            End Get
            Set(nPaperHeight As Double)
                pPaperHeight = nPaperHeight
            End Set
        End Property


        <Description("Papier Breite"),
        DisplayName("PapierBreite"),
        [ReadOnly](True)>
        Public Property PaperWidth() As Double
            Get
                Return pPaperWidth
            End Get
            Set(nPaperWidth As Double)
                pPaperWidth = nPaperWidth
            End Set
        End Property

        <Description("Skalierfaktor Ansichtsfenster"),
        DisplayName("Skalierfaktor Ansichtsfenster"),
        [ReadOnly](True)>
        Public Property VPScale() As Double
            Get
                Return pVPScale
            End Get
            Set(nVPScale As Double)
                pVPScale = nVPScale
            End Set
        End Property


        <Description("Skalierfaktor Ansichtsfenster"),
        DisplayName("Skalierfaktor Papier"),
        [ReadOnly](True)>
        Public Property PaperScale() As Double
            Get
                Return pPaperScale
            End Get
            Set(nPaperScale As Double)
                pPaperScale = nPaperScale
            End Set
        End Property

        <Description("Maßeinheit Papier"),
        DisplayName("Papier Einheiten"),
        [ReadOnly](True)>
        Public Property PaperUnits() As String
            Get
                Return pPaperUnits
            End Get
            Set(nPaperUnits As String)
                pPaperUnits = nPaperUnits
            End Set
        End Property


        ''' <summary>
        ''' The flag is stored exactly as supplied and never computed from the paper and viewport
        ''' sizes, so whoever builds the object decides it.
        ''' </summary>
        <Description("Papier ist größer als Ansichtsfenster"),
        DisplayName("Valid"),
        [ReadOnly](True)>
        Public Property Valid() As Boolean
            Get
                Return pValid
            End Get
            Set(nValid As Boolean)
                pValid = nValid
            End Set
        End Property

        Public Property Frozen() As List(Of String)
            Get
                Return pFrozen
            End Get
            Set(nValue As List(Of String))
                pFrozen = nValue
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Describes one carpet block insertion: its length and width, optional color, name and units,
    ''' and the reference, ID and handle taken from the insertion at construction.
    ''' </summary>
    Friend Class Carpet
        Private pName As String
        Private pColor As String
        Private pLength As Double = 0
        Private pWidth As Double = 0
        Private pBLRef As BlockReference
        Private pID As String
        Private pHandle As Handle
        Private pUnits As Object
        Public Sub New(ByVal BlRef As BlockReference,
                       ByVal Length As Double,
                       ByVal Width As Double,
                       Optional ByVal Color As String = "",
                       Optional ByVal Name As String = "",
                       Optional ByVal Units As Object = Nothing)

            ' Standardwerte einsetzen
            pName = Name
            pColor = Color

            pLength = Length
            pWidth = Width
            pBLRef = BlRef
            ' BlRef must not be Nothing here. The ID is the numeric OldId as text, and both the ID
            ' and the handle are captured now, so they do not change if BlRef is replaced later.
            pID = BlRef.ObjectId.OldId.ToString
            pHandle = BlRef.Handle
            pUnits = Units

        End Sub
        <Description("Länge des Teppichblocks"),
         DisplayName("Länge"),
         [ReadOnly](True)>
        Public Property Length() As Double
            Get
                Return pLength
            End Get
            Set(nLength As Double)
                pLength = nLength
            End Set
        End Property


        <Description("Breite des Teppichblocks"),
         DisplayName("Breite"),
         [ReadOnly](True)>
        Public Property Width() As Double
            Get
                Return pWidth
            End Get
            Set(nWidth As Double)
                pWidth = nWidth
            End Set
        End Property

        <Description("Name des Teppichblocks"),
        DisplayName("Name"),
        [ReadOnly](True)>
        Public Property Name() As String
            Get
                Return pName
            End Get
            Set(tname As String)
                ' The default "" in the constructor keeps Name non-null, but this setter throws if
                ' it is given Nothing.
                pName = tname.Trim
            End Set
        End Property

        <Description("Farbe des Teppich"),
        DisplayName("Farbe"),
        [ReadOnly](True)>
        Public Property Color() As String
            Get
                Return pColor
            End Get
            Set(nColor As String)
                ' Color is trimmed in the same way as Name and throws on Nothing, while the
                ' constructor stores its argument untrimmed.
                pColor = nColor.Trim
            End Set
        End Property

        <Description("Objekt ID des Teppichblocks"),
        DisplayName("Object ID"),
        [ReadOnly](True)>
        Public Property ID() As String
            Get
                Return pID
            End Get
            Set(nID As String)
                pID = nID
            End Set
        End Property


        <Description(""),
        DisplayName("Object Handle"),
        [ReadOnly](True)>
        Public Property Handle() As Handle
            Get
                Return pHandle
            End Get
            Set(nHandle As Handle)
                pHandle = nHandle
            End Set
        End Property

        <Description(""),
        DisplayName("Block Reference"),
        [ReadOnly](True)>
        Public Property BlRef() As BlockReference
            Get
                Return pBLRef
            End Get
            Set(nBlRef As BlockReference)
                pBLRef = nBlRef
            End Set
        End Property

        <Description(""),
        DisplayName("Zeichnungs Einheiten"),
        [ReadOnly](True)>
        Public Property Units() As Object
            Get
                Return pUnits
            End Get
            Set(nUnits As Object)
                pUnits = nUnits
            End Set
        End Property

    End Class

End Class
