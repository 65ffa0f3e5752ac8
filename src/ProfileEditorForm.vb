' Holds the designer-generated half of the profile editor form: disposal of designer components,
' the menu, status-bar and toolbox control fields, and the editor's runtime state. That state
' covers the current selection, drag, Ctrl-drag, rubberband and keyboard-move flags, undo and redo
' snapshot stacks, paste offsets and DPI relayout data. The constructor's order matters:
' collections, the JSON options and the design constants are created first. Then
' InitializeComponent runs, the designed form size is recorded, and the toolbox, tooltips and
' Windows DPI handling are set up.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Text.Json.Serialization


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the component container throws.
        Try
            ' When disposing is False the call comes from finalization, so the managed container
            ' is left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuNew As ToolStripMenuItem
    Friend WithEvents mnuLoad As ToolStripMenuItem
    Friend WithEvents mnuSave As ToolStripMenuItem
    Friend WithEvents mnuSaveAs As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuClose As ToolStripMenuItem
    Friend WithEvents mnuDelete As ToolStripMenuItem
    Friend WithEvents StatusProfile As StatusStrip
    Friend WithEvents lblProfileInfo As ToolStripStatusLabel
    Friend WithEvents StatusControl As StatusStrip
    Friend WithEvents lblSelectionInfo As ToolStripStatusLabel
    Friend WithEvents chkShowBorders As CheckBox
    Friend WithEvents chkShowDots As CheckBox
    Friend WithEvents btnBringToFront As Button
    Friend WithEvents btnSelectNext As Button
    Friend WithEvents btnLoadImage As Button
    Friend WithEvents toolboxPanel As FlowLayoutPanel
    Friend WithEvents btnSetAnchor As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnSendToBack As Button
    Friend WithEvents lblWidthRatio As Label
    Friend WithEvents trkWidthRatio As TrackBar
    Friend WithEvents lblWidthRatioValue As Label
    Friend WithEvents btnResetSquare As Button
    Friend WithEvents pnlRightControls As Panel
    Friend WithEvents mnuEdit As ToolStripMenuItem
    Friend WithEvents mnuCut As ToolStripMenuItem
    Friend WithEvents mnuCopy As ToolStripMenuItem
    Friend WithEvents mnuPaste As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuSelectAll As ToolStripMenuItem
    Friend WithEvents mnuUndo As ToolStripMenuItem
    Friend WithEvents mnuRedo As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents chkShowOMonitorImage As CheckBox
    Friend WithEvents chkPointerMode As CheckBox
    Friend WithEvents lblDisplayMode As Label
    Friend WithEvents cmbSmartDisplayMode As ComboBox
    Friend WithEvents btnResetImage As Button
    Friend WithEvents chkEyeBorder As CheckBox

    ''' <summary>
    ''' This single list is the selection, and it is replaced nowhere in this class.
    ''' </summary>
    Private selectedControls As List(Of DrawableControlAbstract)
    ''' <summary>
    ''' The property returns the same list object, not a copy, so callers who change it change the
    ''' form's selection directly.
    ''' </summary>
    Friend ReadOnly Property SelectedDrawables As List(Of DrawableControlAbstract)
        Get
            Return selectedControls
        End Get
    End Property

    Private dragStartMousePos As Point
    ''' <summary>
    ''' This map is keyed by control and is created in the constructor, so it is never Nothing when
    ''' a drag starts.
    ''' </summary>
    Private dragStartPositions As Dictionary(Of DrawableControlAbstract, Point)
    Private dragOffset As Point
    Private isDraggingControls As Boolean

    Private ctrlDragHasDuplicated As Boolean

    Private ctrlDragOriginalSelection As List(Of DrawableControlAbstract)

    Private pendingCtrlToggleOff As DrawableControlAbstract
    ''' <summary>
    ''' The armed flag is kept apart from the control reference, so the two are read and cleared as
    ''' separate pieces of state.
    ''' </summary>
    Private pendingCtrlToggleOffArmed As Boolean

    Private lastDragMousePos As Point

    Private isSettingAnchor As Boolean

    Private isProgrammaticPointerModeChange As Boolean
    Private isKeyboardResizing As Boolean
    Private isKeyboardMoving As Boolean

    Private isRubberbandSelecting As Boolean
    Private rubberbandStart As Point
    Private rubberbandRect As Rectangle

    Private isHoveringBringToFront As Boolean
    Private isHoveringSendToBack As Boolean

    Private Const BringToFrontText As String = "Bring to Front"
    Private Const BringForwardText As String = "Bring Forward"
    Private Const SendToBackText As String = "Send to Back"
    Private Const SendBackwardText As String = "Send Backward"

    Private hasUnsavedChanges As Boolean

    Private anchorTargets As List(Of SmartGraphicDrawable)

    Private Const SELECTION_BORDER_THICKNESS As Integer = 2

    Private ReadOnly uiTips As ToolTip
    Private _lastRelayoutDpi As Integer

    Private groupResizeMgr As GroupResizeManager

    ''' <summary>
    ''' The canvas is 160 by 160 units at design DPI.
    ''' </summary>
    Private Const CANVAS_SIZE_DESIGN_WIDTH As Integer = 160
    Private Const CANVAS_SIZE_DESIGN_HEIGHT As Integer = 160
    Private canvasBounds As Rectangle
    Private ShowCanvasLines As Boolean
    Private CanvasLineColor As Color
    Private Const CanvasLineWidthPx As Single = 1.0F

    Private _isDpiRelayout As Boolean
    Private ReadOnly DESIGN_DPI As Integer
    Private ReadOnly DESIGN_FORM_SIZE As Size
    Private _uiReady As Boolean
    Private _debugLevel As Integer

    ''' <summary>
    ''' Each entry is a whole serialized snapshot stored as a string, not a diff.
    ''' </summary>
    Friend UndoStack As Stack(Of String)
    Friend RedoStack As Stack(Of String)
    Private Const MaxUndoLevels As Integer = 40

    Private _ProfileInspectorFormm As ProfileInspectorForm

    Private ReadOnly JsonOptions As JsonSerializerOptions

    Private isUpdatingRatioUI As Boolean
    Private dragHasMoved As Boolean

    ''' <summary>
    ''' With a step of 10 and a maximum of 100, the offset can grow by ten steps before reaching the
    ''' maximum.
    ''' </summary>
    Private lastPasteOffset As Integer
    Private Const PasteOffsetStep As Integer = 10
    Private Const PasteOffsetMax As Integer = 100

    ''' <summary>
    ''' Mono's Windows Forms has no Control.DeviceDpi and no DpiChanged event.
    ''' </summary>
    Private Shared ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Public Sub New()
        ' These exist before InitializeComponent, because the designer's trkWidthRatio.Value
        ' raises ValueChanged, whose handler reads the selection.
        selectedControls = New List(Of DrawableControlAbstract)
        ' This map is also built before InitializeComponent, alongside the selection list.
        dragStartPositions = New Dictionary(Of DrawableControlAbstract, Point)
        UndoStack = New Stack(Of String)
        RedoStack = New Stack(Of String)
        ' Default options keep enums as numbers, so the inspector can read the undo snapshots.
        JsonOptions = New JsonSerializerOptions()
        ' uiTips, JsonOptions, DESIGN_DPI and DESIGN_FORM_SIZE are ReadOnly, so they can only be
        ' assigned here in the constructor.
        uiTips = New ToolTip()
        ' 96 is the standard Windows logical DPI for 100 percent scaling.
        DESIGN_DPI = 96
        ShowCanvasLines = True
        CanvasLineColor = Color.Gray

        InitializeComponent()
        ' The size is read after InitializeComponent, so it holds the size set in the designer
        ' rather than the default, and it is taken before any DPI handling can resize the form.
        DESIGN_FORM_SIZE = Size

        InitializeToolbox()
        AddAdditionalTooltips()
        ' On Mono no DPI handler is hooked up, so the form keeps its designed layout.
        If Not IsMono Then HandleDpiChangedOnWindows()
    End Sub

End Class
