' Combines several print documents into one multi-document preview whose data is kept in the
' document stream, and answers printer and paper-size queries through System.Drawing.Printing.
' Documents come in through the AddDocument overloads, which can pad a document to an even page
' count with AddEvenPage before it is appended or inserted into Items. Each overload then clears
' the caller's reference and forces a garbage collection. The appending overload copies a non-null
' line-number object from the document, and the inserting overload copies its orientation. The
' chosen printer name is stored locally and falls back to the system default while unset.
Imports C1.C1Preview
Imports System.ComponentModel
Imports BelveNex.PrintPreview
Imports System.Drawing.Printing

Namespace BelveNex.PrintPreview
<LicenseProvider(GetType(LicFileLicenseProvider))> _
Public Class S1MultiDocument
    Inherits C1MultiDocument

    Private isRegValid As Boolean
    Private m_roLineNumber As RenderObject
    Private mtLandscape As Boolean
    Private m_ShowProgress As Boolean
    Private m_ProductVersion As String
    Private m_Printer As String = ""

    Public Sub New()
        Me.DoEvents = True
        'Redirect the data storage to the document stream
        Me.SetStorage(StorageType.DocumentStream)
        Me.Landscape = False
        Me.m_ShowProgress = False
    End Sub

    Public Property roLineNumber() As RenderObject
        Get
            Return m_roLineNumber
        End Get
        Set(ByVal value As RenderObject)
            m_roLineNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Appends to the end of Items. The document is disposed in every case, and because it is
    ''' passed ByRef the caller's variable is Nothing afterwards.
    ''' </summary>
    Public Overloads Sub AddDocument(ByRef doc As S1PrintDocument, ByVal EnsureEvenPages As Boolean, ByVal SkipDocument As Boolean)
        ' When SkipDocument is True the document is not added, but it is still disposed below.
        If SkipDocument = False Then
            If doc.roLineNumber IsNot Nothing Then
                roLineNumber = doc.roLineNumber
            End If
            If EnsureEvenPages Then AddEvenPage(doc)
            Dim item As C1MultiDocumentItem = Items.Add(doc)
        End If
        doc.Dispose()
        doc = Nothing
        ' Collect queues unreachable objects for finalization, and WaitForPendingFinalizers blocks
        ' until those finalizers have run. This order releases the disposed document's resources
        ' before the call returns.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Inserts at Index instead of appending and does not dispose the document. The document's
    ''' orientation overwrites the Landscape value.
    ''' </summary>
    Public Overloads Sub AddDocument(ByRef doc As S1PrintDocument, ByVal Index As Integer, ByVal EnsureEvenPages As Boolean)
        mtLandscape = doc.Landscape
        If EnsureEvenPages Then AddEvenPage(doc)
        Dim item As C1MultiDocumentItem = Items.Insert(Index, doc)
        doc = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Gives a document with an odd page count an empty last page, so the document after it
    ''' starts on a front page.
    ''' </summary>
    Private Sub AddEvenPage(ByVal doc As S1PrintDocument)
        ' Pages.Count is read after Generate, so the parity test uses the laid-out page count.
        doc.Generate()
        If doc.Pages.Count Mod 2 = 1 Then
            ' The page break before the empty object forces one extra page. A 5-page document
            ' gives 5 Mod 2 = 1, gains a sixth page and is generated again. A 4-page document is
            ' left unchanged.
            doc.Body.Children.Add(New RenderEmpty With {.BreakBefore = BreakEnum.Page})
            doc.Generate()
        End If
    End Sub

    Public ReadOnly Property Ready() As Boolean
        Get
            ' True only when BusyState is exactly Ready.
            Return BusyState = BusyStateEnum.Ready
        End Get
    End Property

    Public Property Landscape() As Boolean
        Get
            Return mtLandscape
        End Get
        Set(ByVal value As Boolean)
            mtLandscape = value
        End Set
    End Property

    Public Property isReg() As Boolean
        Get
            Return isRegValid
        End Get
        Set(ByVal value As Boolean)
            isRegValid = value
        End Set
    End Property

    <Description("Get the list of installed printers.")>
    Public Function InstalledPrinters() As Collection
        Dim printerList As New Collection
        Dim i As Integer
        Dim PrinterName As String
        For i = 0 To PrinterSettings.InstalledPrinters.Count - 1
            PrinterName = PrinterSettings.InstalledPrinters.Item(i)
            ' Each name is also its own key, so a caller can look a printer up by name.
            printerList.Add(PrinterName, PrinterName)
        Next
        Return printerList
    End Function

    <Description("Get the list of papersizes supported by the installed current printer.")>
    Public Function PaperSizes(ByVal PrinterName As String) As Collection
        Dim doc As New PrintDocument
        Dim paperup As New PrinterSettings
        paperup.PrinterName = PrinterName
        Dim PaperSizeList As New Collection
        Dim paper As PaperSize
        ' If the name is not a valid printer, the loop is skipped and an empty collection is
        ' returned.
        If paperup.IsValid Then
            For Each paper In paperup.PaperSizes
                ' Keeps only sizes whose Kind is a defined PaperKind member.
                If [Enum].IsDefined(paper.Kind.[GetType](), paper.Kind) Then
                    ' RawKind, as a string, is the key. If two entries share a RawKind, only the
                    ' first one is kept.
                    If Not PaperSizeList.Contains(CStr(paper.RawKind)) Then
                        PaperSizeList.Add(paper, CStr(paper.RawKind))
                    End If
                End If
            Next
        End If
        doc.Dispose()
        paperup = Nothing
        Return PaperSizeList
    End Function


    <Description("Get/Set current printer name.")>
    Public Property Printer() As String
        Get
            Dim printerup As New PrinterSettings
            ' An empty or unset stored name falls through, and a new PrinterSettings instance
            ' supplies the default printer's name.
            If Not String.IsNullOrEmpty(m_Printer) Then Return m_Printer
            Return printerup.PrinterName
        End Get
        Set(ByVal value As String)
            Dim printerup As New PrinterSettings
            printerup.PrinterName = value
            ' Only the stored string persists; the temporary settings object is discarded.
            m_Printer = value
        End Set
    End Property

    <Description("Get the list of installed printers.")>
    Public ReadOnly Property Printers() As Collection
        Get
            ' Builds the same name-keyed list as InstalledPrinters, rebuilt on every read.
            Dim printerList As New Collection
            Dim i As Integer
            Dim PrinterName As String
            For i = 0 To PrinterSettings.InstalledPrinters.Count - 1
                PrinterName = PrinterSettings.InstalledPrinters.Item(i)
                printerList.Add(PrinterName, PrinterName)
            Next
            Return printerList
        End Get
    End Property

    Public Property ProductVersion() As String
        Get
            Return m_ProductVersion
        End Get
        Set(ByVal value As String)
            m_ProductVersion = value
        End Set
    End Property

    Public Property ShowProgress() As Boolean
        Get
            Return m_ShowProgress
        End Get
        Set(value As Boolean)
            m_ShowProgress = value
        End Set
    End Property

End Class
End Namespace
