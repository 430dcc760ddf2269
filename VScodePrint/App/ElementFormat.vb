' Holds one named element's formatting settings as a mutable record of four integer amounts and
' two flags. Every property is a plain get and set over its private field with no checks, so
' negative amounts and an empty or Nothing name are stored exactly as given. Nothing here computes
' with the values.
Namespace App
    Friend Class ElementFormat
        Private _elementName As String
        Private _before As Integer
        Private _insideStart As Integer
        Private _insideEnd As Integer
        Private _after As Integer
        Private _indent As Boolean
        Private _format As Boolean

        ''' <summary>
        ''' Leaves ElementName Nothing, the four amounts at 0 and both flags False, for callers that
        ''' fill the properties afterwards.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Each argument is stored through its property, in the order given. New ElementFormat("x",
        ''' 1, 0, 0, 2, True, False) gives Before 1, InsideStart 0, InsideEnd 0, After 2, Indent
        ''' True and Format False.
        ''' </summary>
        Friend Sub New(ByVal elementName As String, ByVal before As Integer, ByVal insideStart As Integer, ByVal insideEnd As Integer, ByVal after As Integer, ByVal indent As Boolean, ByVal format As Boolean)
            Me.ElementName = elementName
            Me.Before = before
            Me.InsideStart = insideStart
            Me.InsideEnd = insideEnd
            Me.After = after
            Me.Indent = indent
            Me.Format = format
        End Sub

        Friend Property ElementName() As String
            Get
                Return _elementName
            End Get
            Set(ByVal value As String)
                _elementName = value
            End Set
        End Property

        Friend Property Before() As Integer
            Get
                Return _before
            End Get
            Set(ByVal value As Integer)
                _before = value
            End Set
        End Property

        Friend Property InsideStart() As Integer
            Get
                Return _insideStart
            End Get
            Set(ByVal value As Integer)
                _insideStart = value
            End Set
        End Property

        Friend Property InsideEnd() As Integer
            Get
                Return _insideEnd
            End Get
            Set(ByVal value As Integer)
                _insideEnd = value
            End Set
        End Property

        Friend Property After() As Integer
            Get
                Return _after
            End Get
            Set(ByVal value As Integer)
                _after = value
            End Set
        End Property

        Friend Property Indent() As Boolean
            Get
                Return _indent
            End Get
            Set(ByVal value As Boolean)
                _indent = value
            End Set
        End Property

        Friend Property Format() As Boolean
            Get
                Return _format
            End Get
            Set(ByVal value As Boolean)
                _format = value
            End Set
        End Property
    End Class
End Namespace
