' Stand-in for the host's desktop: add-on and model view module interfaces, the ribbon (plain
' objects the host reads), workspaces, the model player with its 3D palette, the main window,
' messages and the editor's model view base. Not the host program itself.
Imports System.Windows.Forms
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.Settings
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Desktop.Loader
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Desktop.Common

Namespace Datacubist.simplebim.Developer.Desktop

    Public Interface IDesktopAddonModule
        Inherits IModule
        ReadOnly Property Modules As ObjectModel.ReadOnlyCollection(Of Guid)
        Sub ApplicationClose()
        Sub ApplicationStartup()
    End Interface

    Public Interface IModelViewModule
        Inherits IModule
        ReadOnly Property ModelView As ModelView
        ReadOnly Property DefaultWorkspaceGuid As Guid
        Sub SetPlayer(player As SingleModelPlayer)
    End Interface

    Public Interface IWithRibbonTabs
        Function GetRibbonTabs() As List(Of RibbonTab)
        Sub RibbonTabClick(key As String)
        Sub RibbonToolClick(tabKey As String, toolKey As String)
    End Interface

End Namespace

Namespace Datacubist.simplebim.Developer.Desktop.Ribbon

    Public Enum RibbonButtonSize
        Small
        Large
    End Enum

    Public MustInherit Class RibbonTool
        Protected Sub New(key As String, caption As String)
            Me.Key = key
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Caption As String
        Public Property ToolTipText As String
        Public Property BeginGroup As Boolean
        Public Property Enabled As Boolean = True
    End Class

    Public Class RibbonButton
        Inherits RibbonTool
        ''' <summary>
        ''' size and splitButton are dropped and never stored, so this stub keeps no record of how
        ''' the host should draw the button.
        ''' </summary>
        Public Sub New(key As String, caption As String, size As RibbonButtonSize, splitButton As Boolean, image As Bitmap)
            MyBase.New(key, caption)
            Me.Image = image
        End Sub

        Public ReadOnly Property Image As Bitmap
        Public ReadOnly Property MenuItems As New List(Of RibbonMenuItem)
    End Class

    Public Class RibbonMenuItem
        Inherits RibbonTool
        Public Sub New(key As String, caption As String, beginGroup As Boolean)
            MyBase.New(key, caption)
            Me.BeginGroup = beginGroup
        End Sub
    End Class

    Public Class RibbonToggleButton
        Inherits RibbonTool
        ''' <summary>
        ''' captionOn, size, image and imageOn are dropped here; only key, caption and the starting
        ''' state are kept, so the stub has no caption or image for the on state.
        ''' </summary>
        Public Sub New(key As String, caption As String, captionOn As String, size As RibbonButtonSize, image As Bitmap, imageOn As Bitmap, isOn As Boolean)
            MyBase.New(key, caption)
            Me.IsOn = isOn
        End Sub

        Public Property IsOn As Boolean

        ''' <summary>A click flips the toggle.</summary>
        Public Sub Click()
            IsOn = Not IsOn
        End Sub
    End Class

    Public Class RibbonOption
        Inherits RibbonTool
        Public Sub New(key As String, caption As String)
            MyBase.New(key, caption)
        End Sub
    End Class

    Public Class RibbonOptionSet
        Inherits RibbonTool
        Public Sub New(key As String, selectedKey As String)
            MyBase.New(key, String.Empty)
            Me.SelectedKey = selectedKey
        End Sub

        Public Property SelectedKey As String
        Public ReadOnly Property Options As New List(Of RibbonOption)
    End Class

    Public Class RibbonTextBox
        Inherits RibbonTool
        Public Sub New(key As String, caption As String)
            MyBase.New(key, caption)
        End Sub

        Public Property Text As String
        Public Property PasswordChar As Char
        Public Property InitialWidth As Integer
        ''' <summary>Whether the box shows PasswordChar in place of the text.</summary>
        Public Property MaskText As Boolean = True
    End Class

    Public Class RibbonCheckBox
        Inherits RibbonTool
        Private _checked As Boolean

        Public Sub New(key As String, caption As String)
            MyBase.New(key, caption)
        End Sub

        Public Event CheckedChanged(sender As RibbonCheckBox, e As EventArgs)

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If value = _checked Then Return
                _checked = value
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public Class RibbonGroup
        Public Sub New(key As String, caption As String)
            Me.Key = key
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Tools As New List(Of RibbonTool)
    End Class

    Public Class RibbonTab
        Public Sub New(key As String, caption As String)
            Me.Key = key
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Desktop.Workspace

    Public Interface IWorkspaceModule
        Inherits IModule
        ReadOnly Property Layout As WorkspaceLayoutBase
    End Interface

    Public MustInherit Class WorkspaceLayoutBase
        Protected Sub New(canvasPaletteGuid As Guid, canvasName As String)
            Me.CanvasPaletteGuid = canvasPaletteGuid
            Me.CanvasName = canvasName
        End Sub

        ''' <summary>The palette that fills the canvas in the middle of the workspace.</summary>
        Public ReadOnly Property CanvasPaletteGuid As Guid
        Public ReadOnly Property CanvasName As String
    End Class

    Public Class SimpleWorkspaceLayout
        Inherits WorkspaceLayoutBase
        Public Sub New(canvasPaletteGuid As Guid, canvasName As String)
            MyBase.New(canvasPaletteGuid, canvasName)
        End Sub

        Public ReadOnly Property CanvasConfiguration As New ModuleConfiguration
        Public ReadOnly Property AreaLeft As New WorkspaceArea
        Public ReadOnly Property AreaRight As New WorkspaceArea
    End Class

    Public Class WorkspaceArea
        Public ReadOnly Property Panels As New List(Of WorkspacePalettePanel)
        Public ReadOnly Property InitialExtents As New WorkspaceExtents
    End Class

    Public Class WorkspaceExtents
        Public Property RelativeExtent As Integer
    End Class

    Public Class WorkspacePalettePanel
        Public Sub New(extent As Integer, paletteGuid As Guid)
            Me.Extent = extent
            Me.PaletteGuid = paletteGuid
        End Sub

        Public ReadOnly Property Extent As Integer
        Public ReadOnly Property PaletteGuid As Guid
        Public ReadOnly Property PaletteConfiguration As New ModuleConfiguration
        Public Property PaletteSettings As SettingsNode
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Desktop.Geometry3D

    ''' <summary>
    ''' The 3D palette's state: which actors are shown (Nothing for all) and whether all objects are
    ''' ghosted. Rows become actors through the model view, as the 3D view draws them.
    ''' </summary>
    Public Class palette3DBase
        Private ReadOnly _modelView As ModelView

        Friend Sub New(guid As Guid, modelView As ModelView)
            Me.Guid = guid
            _modelView = modelView
        End Sub

        Public ReadOnly Property Guid As Guid
        Public ReadOnly Property ShownActors As ActorKeyCollection
        Public Property IsGhosted As Boolean

        ''' <summary>
        ''' zoom is ignored in this stub; only the set of shown actors changes.
        ''' </summary>
        Public Sub IsolateObjects(rows As RowViewCollection, zoom As Boolean)
            _ShownActors = _modelView.GetActors(rows)
        End Sub

        Public Sub HideAllObjects(zoom As Boolean)
            _ShownActors = New ActorKeyCollection
        End Sub

        Public Sub ShowAllObjects(zoom As Boolean)
            _ShownActors = Nothing
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Desktop.Players

    Public Class RowViewSelectionChangedEventArgs
        Inherits EventArgs

        Public Sub New(selection As RowViewCollection)
            Me.Selection = selection
        End Sub

        Public ReadOnly Property Selection As RowViewCollection

        Public ReadOnly Property HasSelection As Boolean
            Get
                Return Selection.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>Plays one model in one model view, in the workspaces that the host loaded.</summary>
    Public Class SingleModelPlayer
        Private ReadOnly _workspaces As List(Of IWorkspaceModule)
        Private ReadOnly _palettes As New List(Of palette3DBase)

        Public Sub New(workspaces As IEnumerable(Of IWorkspaceModule))
            _workspaces = workspaces.ToList()
        End Sub

        Public Property ActiveModel As Model
        Public Property ActiveModelView As IModelViewModule
        Public ReadOnly Property RowViewSelection As New RowViewCollection

        Public Event RowViewSelectionChanged(source As SingleModelPlayer, e As RowViewSelectionChangedEventArgs)

        ''' <summary>The user selects rows.</summary>
        Public Sub SetSelection(rows As RowViewCollection)
            _RowViewSelection = rows
            RaiseEvent RowViewSelectionChanged(Me, New RowViewSelectionChangedEventArgs(rows))
        End Sub

        ''' <summary>Opens the workspace module with that Guid, with a new palette for its canvas.</summary>
        Public Sub OpenWorkspace(guid As Guid)
            Dim workspace = _workspaces.First(Function(item) item.Guid = guid)
            Broker.Frame.Workspace.Open(guid, workspace.Layout)
            _palettes.Clear()
            _palettes.Add(New palette3DBase(workspace.Layout.CanvasPaletteGuid, ActiveModelView.ModelView))
        End Sub

        Public Function GetPaletteInstances(guid As Guid) As List(Of palette3DBase)
            Return _palettes.FindAll(Function(palette) palette.Guid = guid)
        End Function

        Public Sub SendMessage(message As String)
            For Each palette In _palettes
                Select Case message
                    Case "GHOST_ALL" : palette.IsGhosted = True
                    Case "GHOST_CLEAR" : palette.IsGhosted = False
                    Case "ISOLATE_CLEAR" : palette.ShowAllObjects(False)
                End Select
            Next
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Desktop.Loader

    Public Class DesktopAddonInfo
        Friend Sub New(addon As IDesktopAddonModule)
            Version = New Global.Datacubist.simplebim.Developer.Core.Version(addon.GetType().Assembly.GetName().Version)
        End Sub

        Public ReadOnly Property Version As Global.Datacubist.simplebim.Developer.Core.Version
    End Class

    Public Class ModuleLoader
        Private ReadOnly _addons As New List(Of IDesktopAddonModule)

        ''' <summary>The host registers each add-on it loads.</summary>
        Public Sub Register(addon As IDesktopAddonModule)
            _addons.Add(addon)
        End Sub

        Public Function GetDesktopAddonInfo(guid As Guid) As DesktopAddonInfo
            Return New DesktopAddonInfo(_addons.First(Function(addon) addon.Guid = guid))
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Desktop.FormControls

    Public Module FormTools
        Public Function BitmapToIcon(bitmap As Bitmap) As Icon
            Return Icon.FromHandle(bitmap.GetHicon())
        End Function
    End Module

End Namespace

Namespace Datacubist.simplebim.Editor.Desktop.Common

    Public NotInheritable Class Constants
        Public Const Palette3D As String = "6C2A4B0E-5D0B-4F44-9C1B-0E3D3A9B7F21"
        Public Const Palette3DName As String = "DATACUBIST3D"
    End Class

    Public NotInheritable Class Broker
        Private Shared _frame As EditorFrame

        ''' <summary>The host's main window.</summary>
        Public Shared ReadOnly Property Frame As EditorFrame
            Get
                If _frame Is Nothing Then _frame = New EditorFrame
                Return _frame
            End Get
        End Property
    End Class

    Public Class EditorFrame
        Inherits Form
        Public ReadOnly Property Workspace As New FrameWorkspace
        Public ReadOnly Property ModuleLoader As New ModuleLoader
    End Class

    ''' <summary>The workspace open in the main window.</summary>
    Public Class FrameWorkspace
        Public ReadOnly Property WorkspaceIsOpen As Boolean
        Public ReadOnly Property WorkspaceGuid As Guid
        Public ReadOnly Property Layout As WorkspaceLayoutBase

        Friend Sub Open(guid As Guid, layout As WorkspaceLayoutBase)
            _WorkspaceIsOpen = True
            _WorkspaceGuid = guid
            _Layout = layout
        End Sub
    End Class

    Public NotInheritable Class Messages
        ''' <summary>
        ''' This stub writes to the console and ignores owner, where a Windows Forms host would show
        ''' a message window owned by that window.
        ''' </summary>
        Public Shared Sub ShowInfo(title As String, message As String, owner As IWin32Window)
            Console.WriteLine($"Info: {title}: {message}")
        End Sub

        Public Shared Sub ShowError(title As String, message As String, owner As IWin32Window)
            Console.WriteLine($"Error: {title}: {message}")
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Editor.Desktop.Modules.Basic

    Public Class TableViewEditor
        Inherits TableView
        Public Sub New(model As ModelView, modelTable As Table)
            MyBase.New(model, modelTable)
        End Sub
    End Class

    ''' <summary>
    ''' The editor's model view: its own ribbon groups, its pick solvers and the player it runs in.
    ''' The host reads RibbonGroups and PickSolvers and passes ribbon clicks to ClickRibbonTool.
    ''' </summary>
    Public Class ModelViewEditorBase
        Inherits ModelView

        Protected _modelPlayer As SingleModelPlayer
        Protected _pickSolvers As PickSolverCollection
        Protected _ribbonGroups As List(Of RibbonGroup)

        Public Property UseBasicRibbon As Boolean = True
        Public Property UseBasicRibbonHandler As Boolean = True
        Public Property UseBasicConfigurations As Boolean = True

        Public Overridable ReadOnly Property IncludeAll As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property RibbonGroups As List(Of RibbonGroup)
            Get
                If _ribbonGroups Is Nothing Then
                    _ribbonGroups = New List(Of RibbonGroup)
                    CreateRibbonGroups()
                End If
                Return _ribbonGroups
            End Get
        End Property

        Public ReadOnly Property PickSolvers As PickSolverCollection
            Get
                If _pickSolvers Is Nothing Then CreateConfigurations()
                Return _pickSolvers
            End Get
        End Property

        ''' <summary>A click on a tool of RibbonGroups; False when no handler took the key.</summary>
        Public Function ClickRibbonTool(key As String) As Boolean
            Return HandleRibbonToolClick(key)
        End Function

        Protected Overridable Sub CreateConfigurations()
            _pickSolvers = New PickSolverCollection
        End Sub

        Protected Overridable Sub CreateRibbonGroups()
            If Not UseBasicRibbon Then Return
            Dim group As New RibbonGroup("EDIT", "Edit")
            group.Tools.Add(CreateUndoButton())
            group.Tools.Add(CreateRedoButton())
            _ribbonGroups.Add(group)
        End Sub

        Protected Overridable Function HandleRibbonToolClick(key As String) As Boolean
            Return False
        End Function

        Protected Function CreateUndoButton() As RibbonButton
            Return New RibbonButton("UNDO", "Undo", RibbonButtonSize.Small, False, Nothing)
        End Function

        Protected Function CreateRedoButton() As RibbonButton
            Return New RibbonButton("REDO", "Redo", RibbonButtonSize.Small, False, Nothing)
        End Function

        Protected Overrides Function GetNewTable(modelTable As Table) As TableView
            Return New TableViewEditor(Me, modelTable)
        End Function
    End Class

End Namespace
