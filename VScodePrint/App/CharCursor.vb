' Wraps a character array with a read position. The constructors and Text load the characters and
' set the position, Position moves it, and AtEnd and ToString report what is left from the
' position on. The length is read from the array each time characters are loaded, so it matches
' the buffer that is held.
Namespace App
    Partial Friend Class CharCursor
        Implements IDisposable
        Private mChars As Char()
        Private mPosition As Integer
        ''' <summary>
        ''' Cached from mChars.Length; every path that replaces mChars sets it again.
        ''' </summary>
        Private mLength As Integer
        Friend Enum CursorStage
            Stage0
            Stage1
            Stage2
            Stage3
            Stage4
            Stage5
            Stage6
            Stage7
            Stage8
        End Enum
        Private mStage As CursorStage
        Private mDisposed As Boolean
        ''' <summary>
        ''' The given array itself becomes the buffer, so later changes to that array show through
        ''' Buffer and ToString.
        ''' </summary>
        Friend Sub New(c() As Char)
            mChars = c
            mPosition = 0
            mLength = mChars.Length
        End Sub
        Friend Sub New(c As String)
            mChars = c.ToCharArray
            mPosition = 0
            mLength = mChars.Length
        End Sub
        ''' <summary>
        ''' Reading starts at e: for example, e = 3 over the characters "abcdef" makes ToString
        ''' return "def".
        ''' </summary>
        Friend Sub New(c() As Char, e As Integer)
            mChars = c
            mPosition = e
            mLength = mChars.Length

        End Sub
        Friend WriteOnly Property Position As Integer
            Set
                mPosition = value
            End Set
        End Property
        ''' <summary>
        ''' Example: buffer "abc" at position 1 gives "bc". At position 3 or more the count would be
        ''' zero or less, so the empty string is returned and AtEnd is True.
        ''' </summary>
        Public Overrides Function ToString() As String
            If mPosition < mLength Then
                Return New String(mChars, mPosition, mLength - mPosition)
            Else
                Return String.Empty
            End If
        End Function
        Friend WriteOnly Property Text As String
            Set
                mChars = value.ToCharArray
                mPosition = 0
                mLength = mChars.Length
            End Set
        End Property
        Friend ReadOnly Property Buffer As Char()
            Get
                Return mChars
            End Get
        End Property
        Friend ReadOnly Property CursorPosition As Integer
            Get
                Return mPosition
            End Get
        End Property
        Friend ReadOnly Property AtEnd As Boolean
            Get
                Return mPosition >= mLength
            End Get
        End Property
        Friend WriteOnly Property Stage As CursorStage
            Set
                mStage = value
            End Set
        End Property
        ''' <summary>
        ''' Hands off to the Dispose(Boolean) overload with disposing True, then tells the garbage
        ''' collector not to run a finalizer for this object.
        ''' </summary>
        Friend Overloads Sub Dispose()

            ' Do not make changes to this Sub.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' The IDisposable implementation, so a Using block reaches the same Friend Dispose.
        ''' </summary>
        Private Sub System_IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub

    End Class
End Namespace
