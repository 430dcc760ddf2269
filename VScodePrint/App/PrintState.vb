' Holds the state of one rendering pass: the render mode, the paging and in-tag flags, the space
' character and the section weights. It also defines the enums and small structures that renderers
' use to describe text. FontRun ties a FontCode and FontWeight to a run's text, and RenderOptions
' carries eleven flags. The constructor sets the starting values, and Mode reads or changes the
' render mode afterwards.
Imports C1.C1Report
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace App
Partial Friend Class PrintState
    Implements IDisposable

    Private adInTag As Boolean
    Private adpagingIsComplete As Boolean
    Private adSpaceChar As Char

    Private adcurrentSectionHandleType As FontWeight
    Private adoldSectionHandleType As FontWeight

    Private adRenderMode As RenderMode
    Private adText As System.Text.StringBuilder
    ''' <summary>
    ''' The constructor does not set adText, adCursor or adRuns, so they stay Nothing until
    ''' assigned.
    ''' </summary>
    Private adCursor As CharCursor
    Private adRuns As List(Of FontRun)
    Private adDisposedValue As Boolean

    ''' <summary>
    ''' Starts in Mode14 with paging not yet complete, adInTag off and adSpaceChar set to a single
    ''' space. Mode can change the render mode afterwards.
    ''' </summary>
    Friend Sub New()
        adRenderMode = RenderMode.Mode14
        adpagingIsComplete = False
        adSpaceChar = " "c
        adInTag = False
    End Sub

    ''' <summary>
    ''' A plain get and set over adRenderMode with no range check. A value cast from outside Mode0 to
    ''' Mode14 is stored as given.
    ''' </summary>
    Friend Property Mode() As RenderMode
        Get
            Mode = adRenderMode
        End Get
        Set(ByVal value As RenderMode)
            adRenderMode = value
        End Set
    End Property

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put clean-up code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' In a New or default instance, all eleven flags are False, since Boolean fields default to
    ''' False.
    ''' </summary>
    Friend Structure RenderOptions
        Public Option1 As Boolean
        Public Option2 As Boolean
        Public Option3 As Boolean
        Public Option4 As Boolean
        Public Option5 As Boolean
        Public Option6 As Boolean
        Public Option7 As Boolean
        Public Option8 As Boolean
        Public Option9 As Boolean
        Public Option10 As Boolean
        Public Option11 As Boolean
    End Structure

    ''' <summary>
    ''' FontRun is a Structure, so runs taken from a List(Of FontRun) are copies; setting Text or
    ''' Code on one leaves the list's entry unchanged.
    ''' </summary>
    Friend Structure FontRun
        Private adcType As FontCode
        Private adcFontKey As String
        Private adHandle As FontWeight

        ''' <summary>
        ''' The FontKey argument becomes the run's Text. RenderBase prints Text as the run's
        ''' characters and picks the run's style from Code.
        ''' </summary>
        Friend Sub New(ByVal Type As FontCode, ByVal FontKey As String, ByVal Handle As FontWeight)
            adcType = Type
            adcFontKey = FontKey
            adHandle = Handle
        End Sub
        Friend Property Weight() As FontWeight
            Get
                Weight = adHandle
            End Get
            Set(ByVal value As FontWeight)
                adHandle = value
            End Set
        End Property
        Friend Property Text() As String
            Get
                Text = adcFontKey
            End Get
            Set(ByVal Value As String)
                adcFontKey = Value
            End Set
        End Property
        Friend Property Code() As FontCode
            Get
                Code = adcType
            End Get
            Set(ByVal value As FontCode)
                adcType = value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Each name carries its own value, Face0 = 0 to Face33 = 33, so an Integer casts to the face
    ''' of the same number.
    ''' </summary>
    Friend Enum FontCode As Integer
        Face0 = 0
        Face1 = 1
        Face2 = 2
        Face3 = 3
        Face4 = 4
        Face5 = 5
        Face6 = 6
        Face7 = 7
        Face8 = 8
        Face9 = 9
        Face10 = 10
        Face11 = 11
        Face12 = 12
        Face13 = 13
        Face14 = 14
        Face15 = 15
        Face16 = 16
        Face17 = 17
        Face18 = 18
        Face19 = 19
        Face20 = 20
        Face21 = 21
        Face22 = 22
        Face23 = 23
        Face24 = 24
        Face25 = 25
        Face26 = 26
        Face27 = 27
        Face28 = 28
        Face29 = 29
        Face30 = 30
        Face31 = 31
        Face32 = 32
        Face33 = 33
    End Enum

    ''' <summary>
    ''' Weight0 to Weight10 take the values 0 to 10, and the LANG_ members below reuse values from
    ''' that range.
    ''' </summary>
    Friend Enum FontWeight As Integer
        Weight0 = 0
        Weight1 = 1
        Weight2 = 2
        Weight3 = 3
        Weight4 = 4
        Weight5 = 5
        Weight6 = 6
        Weight7 = 7
        Weight8 = 8
        Weight9 = 9
        Weight10 = 10
        ' The sample source languages of the options preview, one per sample.
        LANG_BASIC = 0
        LANG_CSHARP = 1
        LANG_CPP = 5
        LANG_JAVASCRIPT = 8
        LANG_HTML = 3
        LANG_XML = 6
        LANG_XAML = 7
        LANG_CSS = 2
    End Enum

    ''' <summary>
    ''' Each name matches its value, 0 to 14; a new PrintState starts at Mode14, the top of the
    ''' range.
    ''' </summary>
    Friend Enum RenderMode As Integer
        Mode0 = 0
        Mode1 = 1
        Mode2 = 2
        Mode3 = 3
        Mode4 = 4
        Mode5 = 5
        Mode6 = 6
        Mode7 = 7
        Mode8 = 8
        Mode9 = 9
        Mode10 = 10
        Mode11 = 11
        Mode12 = 12
        Mode13 = 13
        Mode14 = 14
    End Enum

End Class
End Namespace
