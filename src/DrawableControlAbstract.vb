''' <summary>
''' Base for items placed on a profile canvas. It holds position, size and z-order, tests whether a
''' point falls inside its rectangle, and can draw yellow and blue marker dots. Most members are
''' overridable no-ops or fixed defaults, so a subclass supplies drawing through Draw and may add
''' images, mouse handling and anchoring. Assigning ParentForm calls OnParentFormChanged only when
''' the reference actually changes. Disposal follows the Dispose(Boolean) pattern with an empty
''' default.
''' </summary>
Public MustInherit Class DrawableControlAbstract
    Implements IDisposable

    ''' <summary>
    ''' Empty strings make both path properties start non-null.
    ''' </summary>
    Protected Sub New()
        ImagePath = String.Empty
        SourceImagePath = String.Empty
    End Sub

    Public Property ID As String
    Public Property ZOrder As Integer
    Public Property Position As Point
    Public Property Size As Size
    ''' <summary>
    ''' A new rectangle is built from Position and Size on each read; Position (10,20) with Size
    ''' (30,40) spans x 10 to 40 and y 20 to 60.
    ''' </summary>
    Public ReadOnly Property Bounds As Rectangle
        Get
            Return New Rectangle(Position, Size)
        End Get
    End Property
    Public Overridable Property ImagePath As String
    Public Overridable Property SourceImagePath As String

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Overridable Property ParentForm As ProfileCanvasFormAbstract
        Get
            Return m_parentForm
        End Get
        Set(value As ProfileCanvasFormAbstract)
            ' Reference comparison means assigning the same form again fires no notification; the
            ' old value is kept before overwriting so the hook receives both.
            If Not Object.ReferenceEquals(m_parentForm, value) Then
                Dim oldValue = m_parentForm
                m_parentForm = value
                OnParentFormChanged(oldValue, value)
            End If
        End Set
    End Property
    Private m_parentForm As ProfileCanvasFormAbstract

    ''' <summary>
    ''' By default this always reports True and ignores writes.
    ''' </summary>
    Public Overridable Property MaintainAspectRatio As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Overridable ReadOnly Property NaturalImagePixelSize As Size
        Get
            Return Size.Empty
        End Get
    End Property

    Public Overridable Property Anchor As Point
        Get
            Return Point.Empty
        End Get
        Set(value As Point)
        End Set
    End Property
    Public Overridable Property IsTrackingMouse As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Overridable Sub SetImageFromMemory(img As Image)
    End Sub

    Protected Overridable Sub OnParentFormChanged(oldForm As ProfileCanvasFormAbstract, newForm As ProfileCanvasFormAbstract)
    End Sub

    Public Overridable Sub Update()
    End Sub

    Public Overridable ReadOnly Property Description As String
        Get
            Return "Unnamed Control"
        End Get
    End Property
    Public Overridable ReadOnly Property DescriptionLong As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable Sub OnMouseDown(e As MouseEventArgs)
    End Sub
    Public Overridable Sub OnMouseMove(e As MouseEventArgs)
    End Sub
    Public Overridable Sub OnMouseUp(e As MouseEventArgs)
    End Sub
    Public Overridable Sub OnDoubleClick(e As MouseEventArgs)
    End Sub

    Public Overridable Sub LoadImage(Optional ctrlDef As ControlDefinition = Nothing)
    End Sub

    Public Overridable Sub ApplyAnchor(source As DrawableControlAbstract)
    End Sub

    ''' <summary>
    ''' A yellow dot marks the top-left corner and a blue dot marks the center; each 7-pixel ellipse
    ''' starts 3 pixels before its point, so the point is the middle pixel.
    ''' </summary>
    Public Overridable Sub DrawDots(g As Graphics)
        Dim cx As Integer
        Dim cy As Integer

        Using yBrush As New SolidBrush(Color.Yellow)
            g.FillEllipse(yBrush, Position.X - 3, Position.Y - 3, 7, 7)
        End Using

        ' Integer division truncates, so a width of 31 gives an offset of 15.
        cx = Position.X + Size.Width \ 2
        cy = Position.Y + Size.Height \ 2

        Using bBrush As New SolidBrush(Color.Blue)
            g.FillEllipse(bBrush, cx - 3, cy - 3, 7, 7)
        End Using
    End Sub

    ''' <summary>
    ''' Rectangle.Contains includes the left and top edges but excludes the right and bottom, so X
    ''' equal to Position.X + Size.Width misses.
    ''' </summary>
    Public Function HitTest(p As Point) As Boolean
        Dim rect As New Rectangle(Me.Position, Me.Size)
        Return rect.Contains(p)
    End Function

    ''' <summary>
    ''' By default this falls back to the rectangle test.
    ''' </summary>
    Public Overridable Function HitTestPixel(p As Point) As Boolean
        Return HitTest(p)
    End Function

    Public MustOverride Sub Draw(g As Graphics, showDots As Boolean)

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' default does nothing
    End Sub

    ''' <summary>
    ''' Calls Dispose(True) and then suppresses finalization.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
