' Registers a workspace module with a fixed identity, no image and an always-enabled state. The
' module also exposes a layout and a module configuration. Each is built once on its first read,
' cached in a field, and returned as the same object on later reads. The layout holds a single 3D
' canvas and two stacked palette panels in the left area. Both panels use the same palette GUID
' but differ in their SPEAK and LISTEN settings. The configuration marks the module to be hidden
' in the ribbon.
Imports System.Drawing
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Settings
Imports Datacubist.simplebim.Developer.Desktop.Workspace
Imports Datacubist.simplebim.Editor.Desktop.Common

Public Class WorkspaceSeltaDex
    Implements IWorkspaceModule
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Stays Nothing until Layout is first read; after that the same layout object is returned
    ''' every time.
    ''' </summary>
    Private _layout As SimpleWorkspaceLayout
    Private _configuration As ModuleConfiguration

#Region "IWorkspaceModule"
    Public ReadOnly Property Guid As Guid Implements IModule.Guid
        Get
            ' Parsed from a literal on every read, so it yields the same value each time.
            Return New Guid("106A6891-160F-4BBE-BE49-FDAD083BE543")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IModule.Name
        Get
            Return "SeltaDex"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IModule.Description
        Get
            Return "This workspace is to be used with the SeltaDex® add-on"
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
            ' Everything inside this block runs only on the first read, so changes here do not
            ' affect a layout that has already been built.
            If _layout Is Nothing Then
                ' The canvas is built around the palette identified by Constants.Palette3D and a
                ' fixed palette name.
                _layout = New SimpleWorkspaceLayout(New Guid(Datacubist.simplebim.Editor.Desktop.Common.Constants.Palette3D), "DATACUBIST3DPALETTE")
                ' Single-argument Add calls set bare flags, and two-argument calls set key/value
                ' pairs.
                _layout.CanvasConfiguration.Add("USECUSTOMCONFIGURATIONS")
                _layout.CanvasConfiguration.Add("BUCKETTYPE", "CONTAINER")
                _layout.CanvasConfiguration.Add("NUMBEROFVIEWPORTS", "1")
                _layout.CanvasConfiguration.Add("SPECIALFIRSTBUCKET")
                _layout.CanvasConfiguration.Add("RENDERERTYPE", Datacubist.simplebim.Editor.Desktop.Common.Constants.Palette3DName)
                _layout.CanvasConfiguration.Add("ENABLELANDINGZONE")

                _layout.CanvasConfiguration.Add("SPEAK", "ON_HIDDEN")
                _layout.CanvasConfiguration.Add("PEELING", "OFF_HIDDEN")

                ' The first argument is 65 here and 35 for the second panel, which together total
                ' 100, the same figure the single results panel uses in the other workspace.
                Dim objectTabs As New WorkspacePalettePanel(65, New Guid("157E3BAD-26EA-4feb-B3B5-DAD75E40E436"))
                _layout.AreaLeft.Panels.Add(objectTabs)

                ' Sets the initial relative extent of the whole left area to 30.
                _layout.AreaLeft.InitialExtents.RelativeExtent = 30

                objectTabs.PaletteConfiguration.Add("NO_CLOSE")
                objectTabs.PaletteConfiguration.Add("NO_DRAG")
                objectTabs.PaletteConfiguration.Add("NO_MAXIMIZE")
                ' This panel has SPEAK set to ON_HIDDEN and LISTEN set to OFF_HIDDEN, the opposite
                ' of the second panel, which has SPEAK set to ON and LISTEN set to ON_HIDDEN.
                objectTabs.PaletteConfiguration.Add("SPEAK", "ON_HIDDEN")
                objectTabs.PaletteConfiguration.Add("LISTEN", "OFF_HIDDEN")
                objectTabs.PaletteConfiguration.Add("DESCRIPTION", "COLLAPSED")
                objectTabs.PaletteConfiguration.Add("HIGHLIGHT_RELATED_VALUES", "ON")
                ' Opens the top panel on the SELTATOR:MAT table.
                objectTabs.PaletteConfiguration.Add("SELECTED_TABLE", "SELTATOR:MAT")
                ' The reset control and, below, the group-by control are hidden, so users cannot
                ' change the grouping.
                objectTabs.PaletteConfiguration.Add("RESET", "HIDDEN")

                objectTabs.PaletteConfiguration.Add("GROUP_BY", "HIDDEN")

                ' Reuses the same palette GUID as objectTabs, so both panels host the same palette
                ' type with different settings.
                Dim tab As New WorkspacePalettePanel(35, New Guid("157E3BAD-26EA-4feb-B3B5-DAD75E40E436"))
                _layout.AreaLeft.Panels.Add(tab)
                tab.PaletteConfiguration.Add("NO_CLOSE")
                tab.PaletteConfiguration.Add("NO_DRAG")
                tab.PaletteConfiguration.Add("NO_MAXIMIZE")
                tab.PaletteConfiguration.Add("SPEAK", "ON")
                tab.PaletteConfiguration.Add("LISTEN", "ON_HIDDEN")
                tab.PaletteConfiguration.Add("DESCRIPTION", "COLLAPSED")
                tab.PaletteConfiguration.Add("HIGHLIGHT_RELATED_VALUES", "ON")
                tab.PaletteConfiguration.Add("GROUP_BY", "HIDDEN")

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
                ' Also built only once, on the first read.
                _configuration.Add("HIDE_IN_RIBBON")
            End If
            Return _configuration
        End Get
    End Property
#End Region

End Class
