' Registers a second workspace module for viewing calculation results, with the same lazy, cached
' structure as the other workspace. Its identity, name and description are fixed, and its layout
' and configuration are each created on first read and then reused. The layout repeats the same 3D
' canvas entries but places one palette panel, at size 100, in the right area. That panel is
' configured through a StandaloneSettings tree instead of flat palette configuration entries.
' Under PaletteTabs and then Results, the Features/Configuration branch sets the grid display
' options and the Data/ObjectGroupCategory branch sets the classification used to group the
' results.
Imports System.Drawing
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Settings
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Desktop.Common

Public Class WorkspaceSeltaDexResults
    Implements IWorkspaceModule
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Stays Nothing until Layout is first read and is returned unchanged afterwards.
    ''' </summary>
    Private _layout As SimpleWorkspaceLayout
    Private _configuration As ModuleConfiguration

#Region "IWorkspaceModule"
    Public ReadOnly Property Guid As Guid Implements IModule.Guid
        Get
            ' Differs from the GUID of the other workspace, so the two modules have distinct
            ' identities.
            Return New Guid("0C694993-B88E-479F-B302-2595875EE4FD")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IModule.Name
        Get
            Return "SeltaDex® Results"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IModule.Description
        Get
            Return "This workspace is to be used with the SeltaDex® add-on for viewing the calculation results"
        End Get
    End Property

    Public ReadOnly Property Image As Bitmap Implements IModule.Image
        Get
            ' No icon is supplied.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IModule.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Layout As WorkspaceLayoutBase Implements IWorkspaceModule.Layout
        Get
            If _layout Is Nothing Then
                ' These canvas entries match the other workspace exactly; only the palette setup
                ' below differs.
                _layout = New SimpleWorkspaceLayout(New Guid(Datacubist.simplebim.Editor.Desktop.Common.Constants.Palette3D), "DATACUBIST3DPALETTE")
                _layout.CanvasConfiguration.Add("USECUSTOMCONFIGURATIONS")
                _layout.CanvasConfiguration.Add("BUCKETTYPE", "CONTAINER")
                _layout.CanvasConfiguration.Add("NUMBEROFVIEWPORTS", "1")
                _layout.CanvasConfiguration.Add("SPECIALFIRSTBUCKET")
                _layout.CanvasConfiguration.Add("RENDERERTYPE", Datacubist.simplebim.Editor.Desktop.Common.Constants.Palette3DName)
                _layout.CanvasConfiguration.Add("ENABLELANDINGZONE")

                _layout.CanvasConfiguration.Add("SPEAK", "ON_HIDDEN")
                _layout.CanvasConfiguration.Add("PEELING", "OFF_HIDDEN")

                ''Create one palette with the following tabs
                Dim seltaDexResults As New WorkspacePalettePanel(100, New Guid("FE1ECD82-AD93-435c-B5BD-49AC2B3C0DBF"))
                ' The panel goes into the right area, unlike the left-area panels of the other
                ' workspace.
                _layout.AreaRight.Panels.Add(seltaDexResults)

                ''Make the workspace wider than default
                _layout.AreaRight.InitialExtents.RelativeExtent = 50

                ''prevent the palette from being closed and set other properties
                Dim seltaDexResultsSettings As New StandaloneSettings("Settings")
                ' The settings object is attached before any values are set, which relies on the
                ' panel holding a reference to this same object so that later changes still reach
                ' it.
                seltaDexResults.PaletteSettings = seltaDexResultsSettings
                ' These Boolean flags turn off closing, maximizing, dragging, tabs, footer,
                ' ribbon, context menu and quick access tools, leaving a fixed panel captioned by
                ' the Caption value.
                seltaDexResultsSettings.SetOrAddValue("AllowClose", False)
                seltaDexResultsSettings.SetOrAddValue("AllowMaximize", False)
                seltaDexResultsSettings.SetOrAddValue("AllowDrag", False)
                seltaDexResultsSettings.SetOrAddValue("ShowTabs", False)
                seltaDexResultsSettings.SetOrAddValue("ShowFooter", False)
                seltaDexResultsSettings.SetOrAddValue("ShowRibbon", False)
                seltaDexResultsSettings.SetOrAddValue("ShowContextMenu", False)
                seltaDexResultsSettings.SetOrAddValue("ShowQuickAccessTools", False)
                seltaDexResultsSettings.SetOrAddValue("Caption", "SeltaDex® Results")

                ' Each GetOrAddNode call goes one level deeper, building the path PaletteTabs,
                ' then Results, then Features, then Configuration, and reusing any node that
                ' already exists.
                Dim paletteTabs = seltaDexResultsSettings.GetOrAddNode("PaletteTabs")
                Dim resultsTab = paletteTabs.GetOrAddNode("Results")
                Dim featuresSettings = resultsTab.GetOrAddNode("Features")
                Dim resultsPaletteSettings = featuresSettings.GetOrAddNode("Configuration")
                ' Option values are strings; the COLUMN_FILTER_HIDE value below lists several
                ' column names separated by pipes.
                resultsPaletteSettings.SetOrAddValue("COLUMN_ORDER", "ORIGINAL")
                'column filter hide
                resultsPaletteSettings.SetOrAddValue("COLUMN_FILTER_HIDE", "[GroupName]|[GroupCategory]|[GroupObjectCount]|CO2 intensity")
                ' Empty columns are switched off, a filter row is shown, colorizing is off and
                ' hidden, and columns are sized automatically on load.
                resultsPaletteSettings.SetOrAddValue("EMPTY_COLUMNS", "OFF")
                resultsPaletteSettings.SetOrAddValue("FILTER_ROW", "VISIBLE")
                resultsPaletteSettings.SetOrAddValue("COLORIZE", "OFF_HIDDEN")
                resultsPaletteSettings.SetOrAddValue("AUTOSIZE_COLUMNS_ON_LOAD", "ON")
                resultsPaletteSettings.SetOrAddValue("SPEAK", "ON_HIDDEN")


                ' Data is a sibling of Features under the Results tab, so it holds data settings
                ' rather than display options.
                Dim dataSettings = resultsTab.GetOrAddNode("Data")
                Dim objectGroupCategorySettings = dataSettings.GetOrAddNode("ObjectGroupCategory")
                ' Points the object group category of the Results tab at the
                ' SELTATOR:CLASSIFICATION:RESULTS classification.
                objectGroupCategorySettings.SetOrAddValue("Classification", "SELTATOR:CLASSIFICATION:RESULTS")

            End If

            Return _layout
        End Get
    End Property

#End Region

#Region "IWithModuleConfiguration"
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration()
                ' Uses the same ribbon-hiding flag as the other workspace and is likewise built
                ' only once.
                _configuration.Add("HIDE_IN_RIBBON")
            End If
            Return _configuration
        End Get
    End Property
#End Region

End Class
