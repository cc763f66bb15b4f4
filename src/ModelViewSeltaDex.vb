' Adds a model-view module to the simplebim editor that exports material rows to an Excel 97-2003
' workbook, uploads that workbook to a web service configured in an INI file, and imports
' per-material results back from a workbook into manual row groups under a results classification.
' Ribbon clicks arrive through HandleRibbonToolClick or RibbonToolClick and are routed to the
' export, upload, login, import, coloring and selection helpers. Import writes absolute and
' intensity values as group properties. SetResultPercentages and SetResultClusters then derive
' percentage and cluster-label properties, which the Visualize and Select handlers later read back
' from the same groups. Login state, the access token, the quantity-source flag and the
' row-to-details map are instance fields shared by these paths, while the credential text boxes
' and saved credentials are Shared across instances.
Imports System.Web
Imports System.Collections.ObjectModel
Imports Datacubist.simplebim
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Desktop.Geometry3D
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Application
Imports Datacubist.simplebim.Developer.Core.Libraries
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Desktop.Loader
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.Collections
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.DataCube.Commands
Imports Datacubist.simplebim.Editor.Core.Common
Imports Datacubist.simplebim.Editor.Core.Template
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Infragistics.Documents.Excel

Public Class ModelViewSeltaDex
    Inherits ModelViewEditorBase
    Implements IModelViewModule, IWithModuleConfiguration, IWithRibbonTabs

#Region "Constant strings"

    ''' <summary>
    ''' Appended directly to the path returned by Cube.GetTempFolder, so its leading backslash
    ''' supplies the separator. Both upload methods export into this folder and delete their files
    ''' from it.
    ''' </summary>
    Private Const SELTADEX_TEMP_FOLDER As String = "\SeltaDex"

    ''' <summary>
    ''' Header names shared by export and import. ExportToExcelFile writes CLASS, IFCMATERIAL,
    ''' THICKNESS and FULL_NAME as column titles, and ImportResultsFromExcel looks up all ten of
    ''' these, ignoring case, in the first row of a results workbook.
    ''' </summary>
    Private Const RESULT_CLASS As String = "CLASS"
    Private Const RESULT_IFCMATERIAL As String = "IFCMATERIAL"
    Private Const RESULT_THICKNESS As String = "THICKNESS"
    Private Const RESULT_STATUS As String = "RESULT_STATUS"
    Private Const RESULT_ABSOLUTE As String = "RESULT_ABSOLUTE"
    Private Const RESULT_BY_VOLUME As String = "RESULT_BY_VOLUME"
    Private Const RESULT_DETAILS As String = "RESULT_DETAILS"
    Private Const RESULT_DATA_ID As String = "DATA_ID"
    Private Const RESULT_FULL_NAME As String = "FULL_NAME"
    Private Const RESULT_EPD_NUMBER As String = "EPD_NUMBER"

    ''' <summary>
    ''' Cluster labels that SetResultClusters stores in the SELTATOR:RESULTS:INTENSITYCLUSTER
    ''' property, chosen by index through GetClusterNameFromID: 0 gives Lowest, 1 gives the text
    ''' held by STR_3RdHighest, 2 gives STR_2NdHighest and 3 gives Highest. The SELECTINTENSITY
    ''' handlers compare group values against these exact strings, so changing a text stops
    ''' selection of groups labelled by an earlier import.
    ''' </summary>
    Private Const STR_Lowest As String = "Lowest"
    Private Const STR_3RdHighest As String = "2nd Lowest"
    Private Const STR_2NdHighest As String = "2nd Highest"
    Private Const STR_Highest As String = "Highest"
    ''' <summary>
    ''' Returned by GetClusterNameFromID for any index outside 0 to 3.
    ''' </summary>
    Private Const STR_NotDefined As String = "Not defined"

    ''' <summary>
    ''' Labels used instead of the ones above when GetClusterNameFromID is asked for percentage
    ''' names: index 0 gives the 20% text, 1 gives 80%, 2 gives 50% and 3 gives 33%.
    ''' </summary>
    Private Const STR_Lowest_Percentages As String = "20% (Lowest)"
    Private Const STR_3RdHighest_Percentages As String = "80%"
    Private Const STR_2NdHighest_Percentages As String = "50%"
    Private Const STR_Highest_Percentages As String = "33%"

#End Region

#Region "Private variables"

    ''' <summary>
    ''' Decides which workspace the WORKSPACERESULTS button opens next. It starts False, so the
    ''' first click opens the workspace whose GUID differs from DefaultWorkspaceGuid, and every
    ''' click flips it.
    ''' </summary>
    Private _workspaceToggleStateIsResults As Boolean

    ''' <summary>
    ''' Kept as fields so their state can be read after creation. CreateRibbonGroups and
    ''' GetRibbonTabs both assign _ghostToggleButton, so it refers to whichever builder ran last.
    ''' </summary>
    Private _ghostToggleButton As RibbonToggleButton
    Private _ghostToggleButtonCalculation As RibbonToggleButton
    ''' <summary>
    ''' Result buttons that GetRibbonTabs creates disabled. EnableResultButtons switches them on
    ''' after an import or a successful login, and off after a failed login. Each stays Nothing
    ''' until GetRibbonTabs has run.
    ''' </summary>
    Private _buttonPublishResults As RibbonButton
    Private _buttonVisualize As RibbonButton
    Private _buttonSelectImpact As RibbonButton
    Private _buttonSelectIntensity As RibbonButton
    Private _buttonSelectStatus As RibbonButton
    Private _buttonMaterialDetails As RibbonButton
    Private _buttonLogin As RibbonButton

    Private Const _SETTINGFILENAME As String = "SeltaDexSettings.txt"

    ''' <summary>
    ''' Shared WithEvents fields: every GetRibbonTabs call replaces them for all instances of this
    ''' class. TryLogin reads their Text, so GetRibbonTabs must have run before a LOGIN click.
    ''' </summary>
    Private Shared WithEvents _usernameInput As RibbonTextBox
    Private Shared WithEvents _passwordInput As RibbonTextBox
    Private Shared WithEvents _showPasswordChars As RibbonCheckBox

    ''' <summary>
    ''' Saved credentials that OptimiWebServiceAPI.TryGetSettings fills in the constructor. They are
    ''' used only to prefill the ribbon text boxes, and because they are Shared, each new instance
    ''' reloads them for all instances.
    ''' </summary>
    Private Shared _username As String
    Private Shared _password As String

    ''' <summary>
    ''' Set from the load_manually INI value in GetRibbonTabs. When True, a Load Results button is
    ''' added to the results group. It is False whenever the settings file fails validation.
    ''' </summary>
    Private _importManually As Boolean

    ''' <summary>
    ''' Login state. _loggedin gates the calculate-and-download path. The access token in
    ''' _loginResults is appended to the commit URL and passed to the material browser.
    ''' </summary>
    Private _loggedin As Boolean
    Private _loginResults As OptimiWebServiceAPI.LoginResult
    ''' <summary>
    ''' Allows only one material browser at a time: BROWSEMATERIAL creates one only while this is
    ''' Nothing, and the Closed handler clears it.
    ''' </summary>
    Private WithEvents _materialBrowser As FormMaterialBrowser
    ''' <summary>
    ''' Material-details base URL, read once from the INI Material key and then reused.
    ''' </summary>
    Private _materialBaseUrl As String
    ''' <summary>
    ''' Maps each imported material row to the DETAILS value of the first result that claimed it. It
    ''' is rebuilt on every import, is Nothing until the first import, and is handed to the material
    ''' browser.
    ''' </summary>
    Private _matIdDic As Dictionary(Of Row, String)

    ''' <summary>
    ''' Reassigned by both ribbon builders. The option set's default key QTY_DC matches the initial
    ''' False of _publishIfcQuantities.
    ''' </summary>
    Private _qtyOptions As RibbonOptionSet
    ''' <summary>
    ''' Passed to MaterialSeltaDex during export and to MaterialResult.GetRows during import. Only
    ''' the QTY_IFC and QTY_DC clicks change it.
    ''' </summary>
    Private _publishIfcQuantities As Boolean = False

#End Region

#Region "Construction"

    ''' <summary>
    ''' Turns off the base class's basic ribbon, ribbon handler and configurations, because this
    ''' class supplies its own through CreateRibbonGroups, HandleRibbonToolClick, GetRibbonTabs and
    ''' CreateConfigurations. It then reloads any saved username and password into the Shared fields
    ''' through the ByRef arguments and starts in the logged-out state.
    ''' </summary>
    Public Sub New()

        MyBase.UseBasicRibbon = False
        MyBase.UseBasicRibbonHandler = False
        MyBase.UseBasicConfigurations = False

        OptimiWebServiceAPI.TryGetSettings(_username, _password)

        _loggedin = False
        _loginResults = Nothing

    End Sub

#End Region

#Region "IModelViewModule"

    ''' <summary>
    ''' Builds a new Guid from the same constant text on every read, so the value never changes
    ''' between calls.
    ''' </summary>
    Public ReadOnly Property Guid() As System.Guid Implements IModelViewModule.Guid
        Get
            Return New Guid("504F4F85-71E2-42BD-8FF3-52C38DF6C57B")
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IModelViewModule.Name
        Get
            Return "SeltaDex®"
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IModelViewModule.Description
        Get
            Return "This model view is for use with the SeltaDex® add-on"
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements IModelViewModule.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Image() As System.Drawing.Bitmap Implements IModelViewModule.Image
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The module is itself the model view, so the host receives this same instance.
    ''' </summary>
    Public ReadOnly Property ModelView() As Datacubist.simplebim.Developer.Core.DataCube.DataModelView.ModelView Implements IModelViewModule.ModelView
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The same GUID that the WORKSPACERESULTS click and the SELTADEX_PREPARE tab click open.
    ''' </summary>
    Public ReadOnly Property DefaultWorkspaceGuid() As System.Guid Implements IModelViewModule.DefaultWorkspaceGuid
        Get
            Return New Guid("106A6891-160F-4BBE-BE49-FDAD083BE543")

        End Get
    End Property

    ''' <summary>
    ''' Stores the player in the base field _modelPlayer. The workspace, ghosting, palette, export
    ''' and browser handlers all dereference that field, so this must be called before any ribbon
    ''' click reaches them.
    ''' </summary>
    Public Sub SetPlayer(player As Datacubist.simplebim.Developer.Desktop.Players.SingleModelPlayer) Implements IModelViewModule.SetPlayer
        _modelPlayer = player
    End Sub

#End Region

#Region "IWithModuleConfiguration"

    Private _configuration As ModuleConfiguration

    ''' <summary>
    ''' Built on first read and cached. HIDE_IN_RIBBON is the only entry added.
    ''' </summary>
    ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration

        Get
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration()
                _configuration.Add("HIDE_IN_RIBBON")
            End If
            Return _configuration
        End Get


    End Property

#End Region

#Region "ModelViewEditorBase Override Functions"

    ''' <summary>
    ''' Tells the base class not to include everything.
    ''' </summary>
    Public Overrides ReadOnly Property IncludeAll() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Runs the base setup first and then replaces _pickSolvers with a collection holding a single
    ''' MaterialPickSolver, so any solvers the base set up are discarded.
    ''' </summary>
    Protected Overrides Sub CreateConfigurations()

        MyBase.CreateConfigurations()
        Dim pickSolvers As New PickSolverCollection
        pickSolvers.Add(New MaterialPickSolver("Material", "Material"))
        _pickSolvers = pickSolvers
    End Sub

    ''' <summary>
    ''' Builds the two ribbon groups used on the base-class ribbon path. The publish group holds
    ''' undo, redo, quantity-source options, upload and help buttons. The results group holds
    ''' import, coloring, selection, ghosting, reset and workspace buttons. The keys set here are
    ''' the ones HandleRibbonToolClick matches.
    ''' </summary>
    Protected Overrides Sub CreateRibbonGroups()

        Dim button As RibbonButton
        Dim group = New RibbonGroup("PUBLISH", "SeltaDex®")


        button = CreateUndoButton()
        group.Tools.Add(button)

        button = CreateRedoButton()
        group.Tools.Add(button)

        ' Two mutually exclusive options. Their keys, QTY_DC and QTY_IFC, arrive as tool clicks
        ' and set _publishIfcQuantities. QTY_DC is the initial choice.
        _qtyOptions = New RibbonOptionSet("QTY_SETTINGS", "QTY_DC")
        _qtyOptions.Options.Add(New RibbonOption("QTY_DC", "Calculate quantity from geometry (recommended)"))
        _qtyOptions.Options.Add(New RibbonOption("QTY_IFC", "Use quantity from IFC (warning: advanced users only)"))
        _qtyOptions.BeginGroup = True
        group.Tools.Add(_qtyOptions)

        ' Runs TryUploadToWebService, which exports, uploads and then opens the commit URL.
        button = New RibbonButton("PUBLISH_360OPTIMI", "SeltaDex®", RibbonButtonSize.Large, False, My.Resources.small_64)
        button.BeginGroup = True
        button.ToolTipText = "\SeltaDex®\Get accurate, standards-compliant life-cycle assessment done in just one click."
        group.Tools.Add(button)

        button = New RibbonButton("GOTO_360OPTIMI", "Go to web", RibbonButtonSize.Large, False, My.Resources.Question_32)
        button.ToolTipText = "\Go to website\Surf to www.vendor-site.example website to learn more and get support."
        group.Tools.Add(button)

        _ribbonGroups.Add(group)

        group = New RibbonGroup("RESULTS", "SeltaDex® Results")


        ' Loads results from a chosen workbook without going through the service.
        button = New RibbonButton("IMPORTRESULTS", "Import", RibbonButtonSize.Large, False, My.Resources.excel_export)
        button.ToolTipText = "\Import\Import SeltaDex® results from an Excel file"
        group.Tools.Add(button)


        ' On drop-down buttons, the menu item keys reach the click handler, not the button key.
        button = New RibbonButton("VISUALIZE", "Visualize", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "\Visualize\Visualize calculation results"
        button.Enabled = True
        Dim buttonMenuItem As RibbonMenuItem = New RibbonMenuItem("VISUALIZE_ABSOLUTE", "Highest Impact", False)
        buttonMenuItem.ToolTipText = "\Highest Impact\Colorize objects based on Highest Impact values."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("VISUALIZE_INTENSITY", "Impact Intensity", False)
        buttonMenuItem.ToolTipText = "\Impact Intensity\Colorize objects based on by Impact Intensity values."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("VISUALIZE_STATUS", "Status", False)
        buttonMenuItem.ToolTipText = "\Status\Colorize objects based on Status values."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        group.Tools.Add(button)

        button = New RibbonButton("SELECTIMPACT", "Select Impact", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "\Select Impact\Select objects based on calculation results."
        button.Enabled = True
        buttonMenuItem = New RibbonMenuItem("SELECTIMPACT_HIGHEST", "Highest Impact", False)
        buttonMenuItem.ToolTipText = "\Highest Impact\Select objects with highest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTIMPACT_2", "2nd Highest Impact", False)
        buttonMenuItem.ToolTipText = "\2nd Highest Impact\Select objects with second highest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTIMPACT_3", "3rd Highest Impact", False)
        buttonMenuItem.ToolTipText = "\3rd Highest Impact\Select objects with third highest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTIMPACT_LOWEST", "Lowest Impact", False)
        buttonMenuItem.ToolTipText = "\Lowest Impact\Select objects with third lowest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        group.Tools.Add(button)

        button = New RibbonButton("SELECTINTENSITY", "Select Intensity", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "\Select Intensity\Select objects based on calculation results."
        button.Enabled = True
        buttonMenuItem = New RibbonMenuItem("SELECTINTENSITY_HIGHEST", "Highest Impact", False)
        buttonMenuItem.ToolTipText = "\Highest Impact\Select objects with highest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTINTENSITY_2", "2nd Highest Impact", False)
        buttonMenuItem.ToolTipText = "\2nd Highest Impact\Select objects with second highest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTINTENSITY_3", "3rd Highest Impact", False)
        buttonMenuItem.ToolTipText = "\3rd Highest Impact\Select objects with third highest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTINTENSITY_LOWEST", "Lowest Impact", False)
        buttonMenuItem.ToolTipText = "\Lowest Impact\Select objects with third lowest impact."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        group.Tools.Add(button)

        button = New RibbonButton("SELECTSTATUS", "Select Status", RibbonButtonSize.Large, True, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "\Select Status\Select objects with different status"
        button.Enabled = True
        buttonMenuItem = New RibbonMenuItem("SELECTSTATUS_SUCCESS", "Success", False)
        buttonMenuItem.ToolTipText = "\Success\Select objects with Success status."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTSTATUS_IGNORED", "Ignored", False)
        buttonMenuItem.ToolTipText = "\Ignored\Select objects with Ignored status."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("SELECTSTATUS_AMBIGUOUS", "Ambiguous", False)
        buttonMenuItem.ToolTipText = "\Ambiguous\Select objects with Ambiguous status."
        buttonMenuItem.Enabled = True
        button.MenuItems.Add(buttonMenuItem)
        group.Tools.Add(button)

        ' In this group, the GHOSTOBJECTS handler in HandleRibbonToolClick clears ghosting when
        ' the toggle IsOn and ghosts everything otherwise.
        _ghostToggleButton = New RibbonToggleButton("GHOSTOBJECTS", "Ghost All", "Opaque All", RibbonButtonSize.Large, My.Resources.ghost_smooth_32x32, My.Resources.ghost_smooth_32x32, True)
        _ghostToggleButton.ToolTipText = "\Ghost\Ghost or make opaque all objects."
        group.Tools.Add(_ghostToggleButton)

        ' Reapplies the modelled appearance overrides through ResetAppearances.
        button = New RibbonButton("RESETCOLORS", "Reset Colors", RibbonButtonSize.Large, False, My.Resources.Reset_colors_smooth_32x32)
        button.ToolTipText = "\Reset Colors\Reset Colors to original."
        group.Tools.Add(button)

        ' Alternates between the two workspaces according to _workspaceToggleStateIsResults.
        button = New RibbonButton("WORKSPACERESULTS", "Change Workspace", RibbonButtonSize.Large, True, My.Resources.Question_32)
        button.ToolTipText = "\Change Workspace\Toggle workspace between the Calculate and Results workspaces."
        button.Enabled = True
        group.Tools.Add(button)

        _ribbonGroups.Add(group)

    End Sub

    ''' <summary>
    ''' Handles keys from the groups built in CreateRibbonGroups. Each recognised key returns True,
    ''' and any other key returns False to signal that it was not handled here.
    ''' </summary>
    Protected Overrides Function HandleRibbonToolClick(key As String) As Boolean

        Select Case key

            Case "PUBLISH_EXCEL"
                ExportToExcel()
                Return True


            Case "PUBLISH_360OPTIMI"
                TryUploadToWebService()
                Return True


            Case "GOTO_360OPTIMI"
                GotoToWebSite()
                Return True

            Case "QTY_IFC"
                _publishIfcQuantities = True
                Return True

            Case "QTY_DC"
                _publishIfcQuantities = False
                Return True


            Case "WORKSPACERESULTS"
                ' Opens the workspace that matches the current flag and then flips the flag.
                ' Successive clicks therefore alternate between the two GUIDs, starting with the
                ' one that is not DefaultWorkspaceGuid.
                If _workspaceToggleStateIsResults Then
                    'Change to results workspace
                    Dim workspaceGuid = New Guid("106A6891-160F-4BBE-BE49-FDAD083BE543")

                    _modelPlayer.OpenWorkspace(workspaceGuid)
                Else
                    'Change to Visualize light workspace
                    Dim workspaceGuid = New Guid("0C694993-B88E-479F-B302-2595875EE4FD")

                    _modelPlayer.OpenWorkspace(workspaceGuid)
                End If

                _workspaceToggleStateIsResults = Not _workspaceToggleStateIsResults
                Return True


            Case "VISUALIZE_ABSOLUTE"


                ' Colors by the raw absolute value but through the percentage branch of
                ' VisualizeResults, which reverses the scan order and walks cumulative sums.
                Dim identityAbsolute As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:ABSOLUTE")
                VisualizeResults(Me, identityAbsolute, True)
                Return True

            Case "VISUALIZE_INTENSITY"

                Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
                VisualizeResults(Me, identityIntensity, False)
                Return True

            Case "VISUALIZE_STATUS"

                ' VisualizeEnumeration picks colors from group names, so the Ignored group is
                ' split from all other results groups.
                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                VisualizeEnumeration(Me, identityStatus)
                Return True

            Case "IMPORTRESULTS"

                ImportResultsFromExcel()
                Return True


            Case "RESETCOLORS"

                ResetAppearances(Me)
                Return True


            Case "GHOSTOBJECTS"

                ' The toggle is Nothing until a ribbon builder has created it. In that case
                ' nothing is sent, but the click is still reported as handled.
                If _ghostToggleButton IsNot Nothing Then
                    If _ghostToggleButton.IsOn Then
                        _modelPlayer.SendMessage("GHOST_CLEAR")
                    Else
                        ' GHOST! all objecs!
                        _modelPlayer.SendMessage("GHOST_ALL")
                    End If

                End If

                Return True

            Case "SELECTINTENSITY_HIGHEST"

                ' Matches the cluster labels that SetResultClusters wrote during the last import.
                ' Groups with a different label, or without the property, are not revealed.
                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_Highest)
                Return True

            Case "SELECTINTENSITY_2"

                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_2NdHighest)
                Return True


            Case "SELECTINTENSITY_3"


                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_3RdHighest)
                Return True


            Case "SELECTINTENSITY_LOWEST"

                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_Lowest)
                Return True

            Case "SELECTSTATUS_SUCCESS"

                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                TrySelectObjectsFromGroup(identityStatus, "Success")
                Return True


            Case "SELECTSTATUS_IGNORED"


                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                TrySelectObjectsFromGroup(identityStatus, "Ignored")
                Return True

            Case "SELECTSTATUS_AMBIGUOUS"


                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                TrySelectObjectsFromGroup(identityStatus, "Ambiguous")
                Return True


        End Select

        Return False

    End Function


    ''' <summary>
    ''' Material tables, recognised by the SELTATOR:MAT identity, get the specialised
    ''' MaterialTableViewSeltaDex view. Every other table gets the base view.
    ''' </summary>
    Protected Overrides Function GetNewTable(ByVal modelTable As Table) As TableView

        If modelTable.Identities.Contains("SELTATOR:MAT") Then
            Return New MaterialTableViewSeltaDex(Me, modelTable)
        End If

        Return MyBase.GetNewTable(modelTable)

    End Function

    ''' <summary>
    ''' Always keeps the specialised material view. The base filter decides for all other views.
    ''' </summary>
    Protected Overrides Function TableFilter(ByVal item As TableView) As Boolean

        If TypeOf item Is MaterialTableViewSeltaDex Then
            Return True
        End If

        Return MyBase.TableFilter(item)

    End Function

    ''' <summary>
    ''' Material rows reach their objects through the SELTATOR:MAT:USEDBY reference. This follows
    ''' that reference to the using row and merges that row's reference geometry into actors,
    ''' provided the row is filtered in and has geometry. Rows of other tables use the base
    ''' behaviour. If any lookup fails, nothing is added for that row.
    ''' </summary>
    Protected Overrides Sub AddActorsReferencedByRow(ByVal item As RowView, ByVal actors As ActorKeyCollection)

        Dim value As ReferenceValue = Nothing
        Dim rowView As RowView = Nothing

        If item.Table.Identities.Contains("SELTATOR:MAT") Then

            If item.ModelRow.Helper.TryGetReferenceValue("SELTATOR:MAT:USEDBY", value) Then
                If TryGetFilteredInRow(value, rowView) Then
                    If rowView.ModelRow.HasReferenceGeometry Then
                        actors.Merge(rowView.ModelRow.ReferenceGeometry)
                    End If
                End If
            End If
        Else
            MyBase.AddActorsReferencedByRow(item, actors)
        End If

    End Sub


    ''' <summary>
    ''' Once the tables exist, points the template engine at the SELTATOR:SELTADEX template and
    ''' makes its import silent. GetTemplateVersion looks up the same key.
    ''' </summary>
    Protected Overrides Sub AfterCreateTables(ByVal inScopeTables As ModelViewInscopeTableCollection)

        MyBase.AfterCreateTables(inScopeTables)

        TemplateEngine.ImportTemplateKey = "SELTATOR:SELTADEX"

        TemplateEngine.ImportTemplateSilent = True

    End Sub


#End Region

#Region "Private Logic"

    ' this event will be raised after Reload has built new model-view
    Private Sub ModelViewSeltaDex_ModelReloaded(source As ModelView, e As ModelViewReloadEventArgs) Handles MyBase.ModelReloaded

        ' A reload rebuilds the model view, so the results classification and its group category
        ' are ensured again each time. The returned classification is not needed here.
        GetOrAddResultsClassification()

    End Sub

    ''' <summary>
    ''' Selects by status using group names alone. With success True, every results group except the
    ''' one named Ignored contributes its filtered-in rows; with False, only the Ignored group does.
    ''' Ignored is the name ImportResultsFromExcel gives the group of unmatched material rows. The
    ''' merged rows go to RevealObjects, and the result tells whether anything was revealed.
    ''' </summary>
    Private Function TrySelectObjectsBasedOnSuccess(ByVal success As Boolean) As Boolean

        Dim groups As ReadOnlyCollection(Of RowViewGroup)
        ' Every results helper reads groups under this classification key, which
        ' GetOrAddResultsClassification creates.
        Dim classification As ClassificationBase = ModelView.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        groups = ModelView.FilteredInGroups.GetGroupsByClassification(classification, False)

        Dim rowToBeShown As New RowViewCollection

        ' Loop through all the groups. Group is defined by classification "RESULTS". 
        For Each group As RowViewGroup In groups

            ' We only find the rows for the property with the value of input "success"

            If success Then
                If group.Name <> "Ignored" Then
                    If group.HasFilteredInRows Then

                        Dim acTemp = New RowViewCollection(group.FilteredInRows)
                        rowToBeShown.Merge(acTemp)

                    End If
                End If

            Else

                ' Select rows with status Ignored, i.e. not ones that calculated successfully
                If group.Name = "Ignored" Then
                    If group.HasFilteredInRows Then

                        Dim acTemp = New RowViewCollection(group.FilteredInRows)
                        rowToBeShown.Merge(acTemp)

                    End If
                End If
            End If
        Next

        ' Called even when nothing matched, so an empty match hides all objects in the 3D palette.
        RevealObjects(rowToBeShown)

        If rowToBeShown.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reveals the rows of every results group whose property for the identity equals findValue.
    ''' The value must be a StringValue, as the DirectCast requires. Groups without the property, or
    ''' without a resolved value, are skipped. Returns True when at least one row was revealed.
    ''' </summary>
    Private Function TrySelectObjectsFromGroup(identity As IdentityBase, findValue As String) As Boolean

        Dim groups As ReadOnlyCollection(Of RowViewGroup)
        Dim classification As ClassificationBase = ModelView.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        groups = ModelView.FilteredInGroups.GetGroupsByClassification(classification, False)

        Dim rowToBeShown As New RowViewCollection

        ' Loop through all the groups. Group is defined by classification "RESULTS". 
        For Each group As RowViewGroup In groups

            ' We only find the rows for the property with the value of input "findValue"

            Dim groupProperty As RowGroupProperty = Nothing
            If group.ModelGroup.GroupProperties.Contains(identity.Key) Then
                groupProperty = group.ModelGroup.GroupProperties.Item(identity)

                Dim resolvedValue As CellValueBase = Nothing
                resolvedValue = groupProperty.ResolvedValue

                If resolvedValue IsNot Nothing Then

                    Dim sv As StringValue = DirectCast(resolvedValue, StringValue)

                    If sv.Value = findValue Then

                        If group.HasFilteredInRows Then

                            Dim acTemp = New RowViewCollection(group.FilteredInRows)
                            rowToBeShown.Merge(acTemp)

                        End If
                    End If
                End If
            End If


        Next

        RevealObjects(rowToBeShown)

        If rowToBeShown.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Selects groups by their cumulative share of a numeric group property. Groups are bucketed by
    ''' value in a SortedDictionary, and the buckets are walked from the largest key to the
    ''' smallest. Each bucket's key is added to a running sum that is compared against totalValue
    ''' times percentage.
    ''' </summary>
    Private Function TrySelectObjectsFromGroup(propertyIdentity As IdentityBase, percentage As Double, fromTop As Boolean) As Boolean

        Dim groups As ReadOnlyCollection(Of RowViewGroup)
        Dim classification As ClassificationBase = ModelView.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        groups = ModelView.FilteredInGroups.GetGroupsByClassification(classification, False)

        Dim maxValue As Double
        Dim minValue As Double
        Dim firstValue As Boolean = True
        ' Key for groups that lack the property entirely. As the smallest Double, it sorts first,
        ' so after reversal those rows form the last bucket.
        Dim blank As Double = Double.MinValue

        Dim totalValue As Double = 0.0

        ' One bucket per distinct value. Groups that share a value have their rows merged into one
        ' collection.
        Dim resultSet As New SortedDictionary(Of Double, RowViewCollection)

        For Each group As RowViewGroup In groups

            If group.HasFilteredInRows Then
                Dim rowsInGroup = New RowViewCollection(group.FilteredInRows)

                Dim groupProperty As RowGroupProperty = Nothing
                If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                    groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)

                    Dim resolvedValue As CellValueBase = Nothing
                    resolvedValue = groupProperty.ResolvedValue
                    ' DirectCast passes Nothing through, so the null check below still works. Any
                    ' resolved value that is not a DoubleValue throws InvalidCastException here.
                    Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)

                    ' A group that has the property but no resolved value is put into no bucket,
                    ' unlike a group without the property.
                    If resolvedValue IsNot Nothing Then

                        totalValue = totalValue + dv.Value

                        If firstValue Then
                            maxValue = dv.Value
                            minValue = dv.Value
                            firstValue = False
                        Else
                            If maxValue < dv.Value Then
                                maxValue = dv.Value
                            End If
                            If minValue > dv.Value Then
                                minValue = dv.Value
                            End If
                        End If

                        ' Collect the rows related to the cluster value
                        Dim clusterRows As RowViewCollection = Nothing
                        If resultSet.TryGetValue(dv.Value, clusterRows) Then
                            clusterRows.Merge(rowsInGroup)
                        Else
                            clusterRows = New RowViewCollection
                            clusterRows.Merge(rowsInGroup)
                            resultSet.Add(dv.Value, clusterRows)
                        End If

                    End If
                Else
                    Dim clusterRows As RowViewCollection = Nothing
                    If resultSet.TryGetValue(blank, clusterRows) Then
                        clusterRows.Merge(rowsInGroup)
                    Else
                        clusterRows = New RowViewCollection
                        clusterRows.Merge(rowsInGroup)
                        resultSet.Add(blank, clusterRows)
                    End If
                End If
            End If
        Next

        ' LINQ Reverse over the sorted dictionary yields the pairs from the largest key down.
        Dim reversedResultSet = resultSet.Reverse

        Dim rowsToBeShown = New RowViewCollection
        Dim cumulativeValue As Double = 0.0
        Dim detectedFirst = False

        For Each kvp In reversedResultSet

            cumulativeValue += kvp.Key

            ' From the top, buckets are taken while the running sum stays within the share; the
            ' first bucket that crosses it is also taken, and the loop then stops. Example with
            ' percentages 40, 30, 20 and 10 (total 100) and share 0.5: the 40 bucket is taken,
            ' then the sum 70 exceeds 50, so the 30 bucket is taken and the loop ends.
            If fromTop Then
                If cumulativeValue <= totalValue * percentage Then
                    rowsToBeShown.Merge(kvp.Value)
                Else
                    rowsToBeShown.Merge(kvp.Value)
                    Exit For
                End If


            Else

                ' From the bottom, buckets are skipped while the running sum stays within the
                ' share. The first bucket that crosses it is also skipped, and every later bucket
                ' is taken. Example with 40, 30, 20 and 10 and share 0.8: the sums 40 and 70 are
                ' skipped, the sum 90 marks the crossing and is skipped, and only the 10 bucket is
                ' taken.
                If detectedFirst = False AndAlso cumulativeValue <= totalValue * percentage Then

                ElseIf detectedFirst Then
                    rowsToBeShown.Merge(kvp.Value)

                Else
                    detectedFirst = True
                End If

            End If

        Next

        ' Hides all objects when no bucket qualified.
        RevealObjects(rowsToBeShown)

        If rowsToBeShown.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ' Loop through rows of Results Classification, find properties and values and group rows inside one group class based on the range of the property
    Private Sub SetResultClusters(modelview As ModelView, propertyIdentity As IdentityBase, setIdentity As IdentityBase, usePercentages As Boolean)


        ' Splits the distinct values of a numeric results property into four ranges and writes a
        ' cluster label to setIdentity on each results group that has filtered-in rows. A first
        ' pass collects the total, minimum, maximum and de-duplicated value list. The limits
        ' computed from these build four ColorLookUpTableItem ranges. A second pass asks the
        ' ranges in order whether they accept a group's value and writes the label of the first
        ' that does, using an undoable SetRowGroupPropertyValue command.
        Dim firstValue As Boolean = True
        Dim maxValue As Double
        Dim minValue As Double
        ' Entered once in listValues for groups that carry the property with no resolved value.
        ' The second pass labels such groups No Value instead of clustering them.
        Dim blank As Double = Double.MinValue
        Dim listValues As New List(Of Double)
        Dim totalValue As Double = 0.0
        Dim range As Integer
        Dim count As Integer
        Dim listCount As Integer
        ' Both arrays are indexed 0 to 3. upperLimits holds the first value of the next range, and
        ' lowerLimits holds the last value of the current range.
        Dim upperLimits(3), lowerLimits(3) As Double
        Dim a, b, c, d As ColorLookUpTableItem
        Dim limitList(3) As ColorLookUpTableItem

        Dim classification As ClassificationBase = modelview.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = modelview.FilteredInGroups.GetGroupsByClassification(classification, False)

        For Each group As RowViewGroup In groups

            Dim groupProperty As RowGroupProperty = Nothing
            '  Find a groupProperty with the identity, e.g. SELTATOR:RESULTS:ABSOLUTE
            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)

                Dim resolvedValue As CellValueBase = Nothing
                'Get the value of the groupProperty
                resolvedValue = groupProperty.ResolvedValue
                Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)

                'check what are the maximum and minimum values, set the lowerlimit for first cluster
                If resolvedValue IsNot Nothing Then

                    totalValue = totalValue + dv.Value

                    If firstValue Then
                        maxValue = dv.Value
                        minValue = dv.Value
                        firstValue = False
                    Else
                        If maxValue < dv.Value Then
                            maxValue = dv.Value
                        End If
                        If minValue > dv.Value Then
                            minValue = dv.Value
                        End If
                    End If


                    ' Store the values to a list, remove duplicates
                    If Not listValues.Contains(dv.Value) Then
                        listValues.Add(dv.Value)
                    End If

                Else
                    ' Store the blank value to the list
                    If Not listValues.Contains(blank) Then
                        listValues.Add(blank)
                    End If
                End If
            End If
        Next

        ' The rank branch sorts the values ascending. The percentage branch keeps the order in
        ' which the groups were enumerated.
        If usePercentages Then
        Else
            listValues.Sort()
        End If


        ' range is a quarter of the distinct-value count, rounded to an integer. Math.Round uses
        ' banker's rounding, so 10 values give 2.5, which becomes 2, while 11 values give 2.75,
        ' which becomes 3.
        range = CInt(Math.Round(listValues.Count / 4, 0))
        count = 0
        listCount = 1
        ReDim upperLimits(3)
        ReDim lowerLimits(3)

        ' Defaults for limits the loop never reaches: an unset upper limit is the minimum and an
        ' unset lower limit is the maximum.
        upperLimits(0) = minValue
        upperLimits(1) = minValue
        upperLimits(2) = minValue
        upperLimits(3) = minValue

        lowerLimits(0) = maxValue
        lowerLimits(1) = maxValue
        lowerLimits(2) = maxValue
        lowerLimits(3) = maxValue

        ' 0 when no results group carries propertyIdentity and listValues is empty.
        Dim valueBeforeTheLoop = listValues.FirstOrDefault

        If usePercentages = False Then


            ' Starts a new range whenever count passes range times the current range number. With
            ' the values 1 to 8 (range 2), the breaks happen at counts 3, 5 and 7. That gives
            ' lowerLimits 3, 5 and 7 and upperLimits 4, 6 and 8, so the ranges built below are
            ' 1–3, 4–5, 6–7 and 8–8.
            For Each value In listValues

                If count > range * listCount Then
                    upperLimits(listCount - 1) = value
                    lowerLimits(listCount - 1) = valueBeforeTheLoop
                    listCount += 1
                End If

                valueBeforeTheLoop = value
                count += 1

            Next

            ' Each range runs from the previous range's upper limit to its own lower limit. The
            ' first starts at minValue and the last ends at maxValue. The color pairs are the same
            ' as in VisualizeResults, but here only which range accepts the value matters.
            a = New ColorLookUpTableItem(minValue, lowerLimits(0), range, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            b = New ColorLookUpTableItem(upperLimits(0), lowerLimits(1), range, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            c = New ColorLookUpTableItem(upperLimits(1), lowerLimits(2), range, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            d = New ColorLookUpTableItem(upperLimits(2), maxValue, range, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))

        Else


            ' Thresholds at 33%, 50%, 80% and 100% of the summed values.
            Dim percentages As Double() = {totalValue * 0.33, totalValue * 0.5, totalValue * 0.8, totalValue * 1.0}

            Dim cumulativeValue = 0.0
            listCount = 0

            valueBeforeTheLoop = listValues.FirstOrDefault

            firstValue = True
            ' The first value in listValues only seeds valueBeforeTheLoop and is not added to the
            ' running sum. Each later value is added, and crossing the next threshold records a
            ' limit pair. For values 50, 30 and 20 (total 100): 50 is skipped, 30 makes the sum
            ' 30, which is below 33, and 20 makes it 50, which exceeds 33, so upperLimits(0)
            ' becomes 20 and lowerLimits(0) becomes 30.
            For Each value In listValues
                If firstValue = True Then
                    firstValue = False
                Else
                    cumulativeValue += value
                    If cumulativeValue > percentages(listCount) Then
                        upperLimits(listCount) = value
                        lowerLimits(listCount) = valueBeforeTheLoop
                        listCount += 1
                    End If

                    valueBeforeTheLoop = value

                End If
            Next

            ' In this branch, the first three ranges all start at minValue, so the order of
            ' limitList decides which range a value lands in.
            a = New ColorLookUpTableItem(minValue, lowerLimits(0), range, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            b = New ColorLookUpTableItem(minValue, lowerLimits(1), range, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            c = New ColorLookUpTableItem(minValue, lowerLimits(2), range, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            d = New ColorLookUpTableItem(upperLimits(2), maxValue, range, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))

        End If

        limitList(0) = a
        limitList(1) = b
        limitList(2) = c
        limitList(3) = d

        ' Events stay suspended and every label write shares one undo scope, so a single undo
        ' reverts the whole labelling. EndUndoScope and ResumeEvents below must stay paired with
        ' these calls.
        modelview.SuspendEvents(True)
        CommandEngine.Create.BeginUndoScope()

        For Each group As RowViewGroup In groups
            Dim groupProperty As RowGroupProperty = Nothing
            ' If group has grouping property

            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                ' only add to below dictionary if  prop is not null


                groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim resolvedValue As CellValueBase = Nothing
                resolvedValue = groupProperty.ResolvedValue

                Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)


                If group.HasFilteredInRows Then

                    ' Loop through lookuptable to find the set value for the group

                    If resolvedValue IsNot Nothing AndAlso dv.Value <> Double.MinValue Then
                        ' Ranges are tried in order from 0 to 3. The first and last flags are True
                        ' only for index 0 and index 3 respectively. The index of the first range
                        ' that accepts the value selects the label; for example, if range 1
                        ' accepts first, the label is the text held by STR_3RdHighest.
                        Dim counter = 0
                        While counter < limitList.Length

                            Dim firstCluster = False
                            Dim lastCluster = False
                            If counter = 0 Then firstCluster = True
                            If counter = limitList.Length - 1 Then lastCluster = True

                            If limitList(counter).TryGetColorForValue(dv.Value, firstCluster, lastCluster, Nothing) Then
                                ' If value found, then do command based on cmd parameters that were passed in
                                Dim command As New SetRowGroupPropertyValue(group.ModelGroup, setIdentity, New StringValue(GetClusterNameFromID(counter, usePercentages)))
                                CommandEngine.Create.DoModelCommandWithUndo(modelview.Model, command)
                                Exit While
                            End If


                            ' increment
                            counter = counter + 1
                        End While

                    Else
                        ' Groups with no value, or with the blank marker, are labelled No Value,
                        ' so no cluster selection ever matches them.
                        Dim command As New SetRowGroupPropertyValue(group.ModelGroup, setIdentity, New StringValue("No Value"))
                        CommandEngine.Create.DoModelCommandWithUndo(modelview.Model, command)
                    End If

                End If
            End If
        Next

        CommandEngine.Create.EndUndoScope()

        modelview.ResumeEvents(False)

    End Sub

    ''' <summary>
    ''' Writes each results group's share of the summed property as a percentage rounded to one
    ''' decimal; for example, 25 out of a total of 200 gives 12.5. The first pass sums every
    ''' resolved value. The second pass writes the share, or 0 for groups without a value, to
    ''' setIdentity on groups with filtered-in rows only, inside one undo scope with events
    ''' suspended.
    ''' </summary>
    Private Sub SetResultPercentages(modelview As ModelView, propertyIdentity As IdentityBase, setIdentity As IdentityBase)

        Dim totalValue As Double = 0.0
        Dim percentage As Double
        Dim command As SetRowGroupPropertyValue


        Dim classification As ClassificationBase = modelview.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = modelview.FilteredInGroups.GetGroupsByClassification(classification, False)

        For Each group As RowViewGroup In groups

            Dim groupProperty As RowGroupProperty = Nothing
            '  Find a groupProperty with the identity, e.g. SELTATOR:RESULTS:ABSOLUTE
            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)

                Dim resolvedValue As CellValueBase = Nothing

                'Get the value of the groupProperty
                resolvedValue = groupProperty.ResolvedValue
                Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)

                If resolvedValue IsNot Nothing Then
                    totalValue = totalValue + dv.Value

                End If
            End If
        Next

        modelview.SuspendEvents(True)
        CommandEngine.Create.BeginUndoScope()

        For Each group As RowViewGroup In groups
            Dim groupProperty As RowGroupProperty = Nothing
            ' If group has grouping property

            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                ' only add to below dictionary if  prop is not null


                groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim resolvedValue As CellValueBase = Nothing
                resolvedValue = groupProperty.ResolvedValue

                Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)


                If group.HasFilteredInRows Then

                    If resolvedValue IsNot Nothing AndAlso dv.Value <> Double.MinValue Then

                        percentage = Math.Round(dv.Value / totalValue * 100, 1)
                        command = New SetRowGroupPropertyValue(group.ModelGroup, setIdentity, New DoubleValue(percentage))
                        CommandEngine.Create.DoModelCommandWithUndo(modelview.Model, command)


                    Else
                        command = New SetRowGroupPropertyValue(group.ModelGroup, setIdentity, New DoubleValue(0))
                        CommandEngine.Create.DoModelCommandWithUndo(modelview.Model, command)
                    End If

                End If
            End If
        Next

        CommandEngine.Create.EndUndoScope()

        modelview.ResumeEvents(False)

    End Sub

    ' Input int id is returned back as string
    Private Function GetClusterNameFromID(id As Integer, percentages As Boolean) As String

        ' Maps a range index to its label. In the rank set, index 1 returns the text of
        ' STR_3RdHighest and index 2 the text of STR_2NdHighest, so the labels follow index order,
        ' not the constant names.
        If percentages Then
            Select Case id
                Case 0
                    Return STR_Lowest_Percentages
                Case 1
                    Return STR_3RdHighest_Percentages
                Case 2
                    Return STR_2NdHighest_Percentages
                Case 3
                    Return STR_Highest_Percentages
                Case Else
                    Return STR_NotDefined
            End Select
        Else
            Select Case id
                Case 0
                    Return STR_Lowest
                Case 1
                    Return STR_3RdHighest
                Case 2
                    Return STR_2NdHighest
                Case 3
                    Return STR_Highest
                Case Else
                    Return STR_NotDefined
            End Select
        End If


    End Function

    ''' <summary>
    ''' Colors the geometry of the objects that use each material according to where the material's
    ''' result value falls among four ranges. The value scan and limit computation mirror
    ''' SetResultClusters, except that the percentage branch reverses the scan order first. Each
    ''' results group with filtered-in rows is tested against the ranges in order, and its rows are
    ''' gathered under the color the first accepting range returns. Finally, the material rows are
    ''' mapped to object rows and each color is applied within one undo scope.
    ''' </summary>
    Private Sub VisualizeResults(modelview As ModelView, propertyIdentity As IdentityBase, usePercentages As Boolean)

        Dim maxValue As Double
        Dim minValue As Double
        Dim firstValue As Boolean = True
        Dim blank As Double = Double.MinValue
        ' Alpha 0 marks the bucket for groups without a value. FromArgb with three arguments gives
        ' alpha 255, so no range color collides with it. The apply loop tests A = 0 to paint these
        ' objects at half transparency.
        Dim colorBlank = Color.FromArgb(0, 125, 125, 125)
        Dim listValues As New List(Of Double)
        Dim totalValue As Double = 0.0
        Dim range As Integer
        Dim count As Integer
        Dim listCount As Integer
        Dim upperLimits(3), lowerLimits(3) As Double
        Dim a, b, c, d As ColorLookUpTableItem
        Dim limitList(3) As ColorLookUpTableItem

        Dim classification As ClassificationBase = modelview.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = modelview.FilteredInGroups.GetGroupsByClassification(classification, False)

        For Each group As RowViewGroup In groups

            Dim groupProperty As RowGroupProperty = Nothing

            ' Find a groupProperty with the identity, e.g. SELTATOR:RESULTS:ABSOLUTE
            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)

                Dim resolvedValue As CellValueBase = Nothing

                'Get the value of the groupProperty
                resolvedValue = groupProperty.ResolvedValue
                Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)

                'check what are the maximum and minimum values, set the lowerlimit for first cluster
                If resolvedValue IsNot Nothing Then

                    totalValue += dv.Value

                    If firstValue Then
                        maxValue = dv.Value
                        minValue = dv.Value
                        firstValue = False
                    Else
                        If maxValue < dv.Value Then
                            maxValue = dv.Value
                        End If
                        If minValue > dv.Value Then
                            minValue = dv.Value
                        End If
                    End If

                    ' Store the values to a list, remove duplicates
                    If Not listValues.Contains(dv.Value) Then
                        listValues.Add(dv.Value)
                    End If

                Else
                    ' Store the blank value to the list
                    If Not listValues.Contains(blank) Then
                        listValues.Add(blank)
                    End If
                End If
            End If
        Next

        ' Percentage mode walks the values in reverse of the order in which the groups were
        ' scanned. Rank mode sorts ascending, which puts the blank marker first if it is present.
        If usePercentages Then
            listValues.Reverse()
        Else
            listValues.Sort()
        End If

        range = CInt(Math.Round(listValues.Count / 4, 0))
        count = 0
        listCount = 1
        ReDim upperLimits(3)
        ReDim lowerLimits(3)

        upperLimits(0) = minValue
        upperLimits(1) = minValue
        upperLimits(2) = minValue
        upperLimits(3) = minValue

        lowerLimits(0) = maxValue
        lowerLimits(1) = maxValue
        lowerLimits(2) = maxValue
        lowerLimits(3) = maxValue

        ' In rank mode this starts as the smallest sorted value. In percentage mode it is reset
        ' below.
        Dim valueBeforeTheLoop = listValues.FirstOrDefault

        If usePercentages = False Then

            For Each value In listValues

                If count > range * listCount Then
                    upperLimits(listCount - 1) = value
                    lowerLimits(listCount - 1) = valueBeforeTheLoop
                    listCount += 1
                End If

                valueBeforeTheLoop = value
                count += 1
            Next

            a = New ColorLookUpTableItem(minValue, lowerLimits(0), range, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            b = New ColorLookUpTableItem(upperLimits(0), lowerLimits(1), range, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            c = New ColorLookUpTableItem(upperLimits(1), lowerLimits(2), range, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            d = New ColorLookUpTableItem(upperLimits(2), maxValue, range, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))

        Else

            ' Thresholds at 33%, 50%, 80% and 100% of the total. The walk below fills one limit
            ' pair each time the running sum crosses the next threshold, with the same first-value
            ' skip as SetResultClusters.
            Dim percentages As Double() = {totalValue * 0.33, totalValue * 0.5, totalValue * 0.8, totalValue * 1.0}

            Dim cumulativeValue = 0.0

            listCount = 0

            valueBeforeTheLoop = listValues.FirstOrDefault

            firstValue = True
            For Each value In listValues
                If firstValue = True Then
                    firstValue = False
                Else
                    cumulativeValue += value
                    If cumulativeValue > percentages(listCount) Then
                        upperLimits(listCount) = value
                        lowerLimits(listCount) = valueBeforeTheLoop
                        listCount += 1
                    End If

                    valueBeforeTheLoop = value

                End If
            Next

            ' The first three ranges again all begin at minValue, so range order decides where a
            ' value lands.
            a = New ColorLookUpTableItem(minValue, lowerLimits(0), range, Color.FromArgb(118, 205, 2), Color.FromArgb(223, 254, 0))
            b = New ColorLookUpTableItem(minValue, lowerLimits(1), range, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
            c = New ColorLookUpTableItem(minValue, lowerLimits(2), range, Color.FromArgb(234, 121, 3), Color.FromArgb(255, 93, 0))
            d = New ColorLookUpTableItem(upperLimits(2), maxValue, range, Color.FromArgb(217, 61, 0), Color.FromArgb(218, 0, 0))

        End If


        limitList(0) = a
        limitList(1) = b
        limitList(2) = c
        limitList(3) = d

        '*****************************************************************************

        Dim appearanceDictionary As Dictionary(Of Color, RowViewCollection)
        appearanceDictionary = New Dictionary(Of Color, RowViewCollection)
        For Each group As RowViewGroup In groups
            Dim groupProperty As RowGroupProperty = Nothing
            ' If group has grouping property

            If group.ModelGroup.GroupProperties.Contains(propertyIdentity.Key) Then
                ' only add to below dictionary if  prop is not null


                groupProperty = group.ModelGroup.GroupProperties.Item(propertyIdentity)
                Dim resolvedValue As CellValueBase = Nothing

                resolvedValue = groupProperty.ResolvedValue

                Dim dv As DoubleValue = DirectCast(resolvedValue, DoubleValue)


                ' Only groups with filtered-in rows are colored. Their rows merge into the
                ' collection for their color, so many groups can share one color entry and one
                ' command.
                If group.HasFilteredInRows Then

                    Dim groupRows = New RowViewCollection(group.FilteredInRows)

                    ' Loop through lookuptable to find the set value for the group

                    If resolvedValue IsNot Nothing AndAlso dv.Value <> Double.MinValue Then

                        Dim coloredValue As Color
                        Dim counter = 0
                        While counter < limitList.Length
                            Dim firstCluster = False
                            Dim lastCluster = False
                            If counter = 0 Then firstCluster = True
                            If counter = limitList.Length - 1 Then lastCluster = True

                            ' The first range that accepts the value supplies the color through
                            ' the ByRef argument.
                            If limitList(counter).TryGetColorForValue(dv.Value, firstCluster, lastCluster, coloredValue) Then
                                ' If value found, then add  into dictionary that was created above
                                If appearanceDictionary.ContainsKey(coloredValue) Then
                                    appearanceDictionary(coloredValue).Merge(groupRows)
                                Else
                                    Dim acTemp = New RowViewCollection
                                    acTemp.Merge(groupRows)
                                    appearanceDictionary.Add(coloredValue, acTemp)
                                End If
                                Exit While
                            End If



                            ' increment
                            counter = counter + 1
                        End While

                    Else
                        If appearanceDictionary.ContainsKey(colorBlank) Then
                            appearanceDictionary(colorBlank).Merge(groupRows)
                        Else
                            Dim acTemp = New RowViewCollection
                            acTemp.Merge(groupRows)
                            appearanceDictionary.Add(colorBlank, acTemp)
                        End If
                    End If

                End If
            End If
        Next

        '*****************************************************************************

        modelview.SuspendEvents(True)
        CommandEngine.Create.BeginUndoScope()

        ' Each color entry becomes one SetColor command once its material rows are mapped to
        ' object rows. Entries whose materials reference no filtered-in geometry are skipped.
        For Each color As Color In appearanceDictionary.Keys
            Dim newAcTemp As RowViewCollection = Nothing
            If TryGetObjectInstanceRowsFromMaterialRows(appearanceDictionary(color), newAcTemp) Then
                If color.A = 0 Then
                    SetColor(modelview, newAcTemp, colorBlank, New Transparency(TransparencyType.Percentage50))
                Else
                    SetColor(modelview, newAcTemp, color)
                End If
            End If
        Next

        CommandEngine.Create.EndUndoScope()

        modelview.ResumeEvents(False)
    End Sub

    ''' <summary>
    ''' Works on the first 3D palette instance only. An empty or Nothing collection hides every
    ''' object; otherwise the rows are isolated, which is how the selection helpers show what
    ''' matched.
    ''' </summary>
    Private Sub RevealObjects(rowviews As RowViewCollection)

        For Each paletteModule As palette3DBase In _modelPlayer.GetPaletteInstances(New Guid(Editor.Desktop.Common.Constants.Palette3D))

            If rowviews Is Nothing OrElse rowviews.Count = 0 Then
                paletteModule.HideAllObjects(True)
                Exit For
            End If


            paletteModule.IsolateObjects(rowviews, True)

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Calls ShowAllObjects on the first 3D palette instance only. The Visualize handlers in
    ''' RibbonToolClick call this before coloring.
    ''' </summary>
    Private Sub ShowAllObjects()

        For Each paletteModule As palette3DBase In _modelPlayer.GetPaletteInstances(New Guid(Editor.Desktop.Common.Constants.Palette3D))

            paletteModule.ShowAllObjects(False)
            Exit For

        Next

    End Sub


    ''' <summary>
    ''' Colors object rows by a name-based split: the results group named Ignored becomes gray at
    ''' half transparency, and every other results group with filtered-in rows becomes green.
    ''' </summary>
    Private Sub VisualizeEnumeration(modelview As ModelView, propertyIdentity As IdentityBase)

        Dim greenColor As Color
        Dim blankColor As Color
        Dim grayColor As Color
        ' Gray and blank both have alpha 0, so they share one dictionary key, and the apply loop
        ' renders that key as gray at 50% transparency. Green has alpha 255 and is applied opaque.
        grayColor = Color.FromArgb(0, 125, 125, 125)
        greenColor = Color.FromArgb(0, 255, 0)
        blankColor = Color.FromArgb(0, 125, 125, 125)

        Dim appearanceDictionary As Dictionary(Of Color, RowViewCollection)
        appearanceDictionary = New Dictionary(Of Color, RowViewCollection)

        Dim classification As ClassificationBase = modelview.Cube.Classifications("SELTATOR:CLASSIFICATION:RESULTS")
        Dim groups As ReadOnlyCollection(Of RowViewGroup) = modelview.FilteredInGroups.GetGroupsByClassification(classification, False)


        For Each group As RowViewGroup In groups

            Dim selectedColor As Color
            If group.Name = "Ignored" Then
                selectedColor = blankColor
            Else
                selectedColor = greenColor
            End If

            Dim filteredInRows = New RowViewCollection(group.FilteredInRows)

            If filteredInRows IsNot Nothing AndAlso filteredInRows.Count > 0 Then
                If appearanceDictionary.ContainsKey(selectedColor) Then
                    appearanceDictionary(selectedColor).Merge(filteredInRows)
                Else
                    Dim acTemp = New RowViewCollection
                    acTemp.Merge(filteredInRows)
                    appearanceDictionary.Add(selectedColor, acTemp)
                End If
            End If
        Next

        modelview.SuspendEvents(True)
        CommandEngine.Create.BeginUndoScope()

        For Each color As Color In appearanceDictionary.Keys

            Dim newAcTemp As RowViewCollection = Nothing
            If TryGetObjectInstanceRowsFromMaterialRows(appearanceDictionary(color), newAcTemp) Then
                If color.A = 0 Then
                    SetColor(modelview, newAcTemp, grayColor, New Transparency(TransparencyType.Percentage50))
                Else
                    SetColor(modelview, newAcTemp, color)
                End If

            End If

        Next

        CommandEngine.Create.EndUndoScope()
        modelview.ResumeEvents(False)

    End Sub

    ''' <summary>
    ''' Converts material rows to the object rows they reference through SELTATOR:MAT:USEDBY. Only
    ''' referenced rows that are filtered in and have reference geometry are kept. Returns False and
    ''' leaves objectInstanceRows unchanged when nothing qualifies, so callers test the result
    ''' before using it.
    ''' </summary>
    Private Function TryGetObjectInstanceRowsFromMaterialRows(materialRows As RowViewCollection, ByRef objectInstanceRows As RowViewCollection) As Boolean

        Dim objectInstanceAc As New RowViewCollection
        Dim value As ReferenceValue
        Dim row As RowView
        For Each rowView As RowView In materialRows
            value = Nothing
            If rowView.ModelRow.Helper.TryGetReferenceValue("SELTATOR:MAT:USEDBY", value) Then
                row = Nothing
                If TryGetFilteredInRow(value, row) Then
                    If row.ModelRow.HasReferenceGeometry Then
                        objectInstanceAc.Add(row)
                    End If
                End If
            End If
        Next

        If objectInstanceAc.Count > 0 Then
            objectInstanceRows = objectInstanceAc
            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Chooses the SetRowViewAppearance constructor by which arguments are set: without a
    ''' transparency it sets color only, with a transparency and an empty Color it sets transparency
    ''' only, and with both it sets both. The command runs through the undo engine, and callers wrap
    ''' these calls in BeginUndoScope and EndUndoScope.
    ''' </summary>
    Private Sub SetColor(modelview As ModelView, rowviews As RowViewCollection, color As Color, Optional transparency As Transparency = Nothing)

        Dim command As SetRowViewAppearance

        If transparency = Nothing Then
            command = New SetRowViewAppearance(rowviews, color)
        Else
            If color = Nothing Then
                command = New SetRowViewAppearance(rowviews, transparency)
            Else
                command = New SetRowViewAppearance(rowviews, color, transparency)
            End If
        End If

        CommandEngine.Create.DoModelViewCommandWithUndo(modelview, command)

    End Sub

    ''' <summary>
    ''' Restores modelled appearances. Each in-scope row gets its own Appearance3D override, or
    ''' failing that its table's override. Rows are grouped by appearance, so one command per
    ''' distinct appearance is issued within a single undo scope. Rows with neither override are not
    ''' touched, so colors set by VisualizeResults remain on them.
    ''' </summary>
    Private Sub ResetAppearances(modelview As ModelView)

        Dim appearanceDictionary As New Dictionary(Of Appearance3D, RowViewCollection)
        Dim tv As TableView
        Dim appearance3DOverrideFromTable As Appearance3D
        Dim appearance3DOverride As Appearance3D
        Dim rowView As RowView
        Dim rowviews As RowViewCollection
        Dim rowviewsModal As RowViewCollection
        Dim command As SetRowViewAppearance

        ' Walks only in-scope tables and rows, so rows outside the model view's scope keep their
        ' current appearance.
        For Each tv In modelview.InScopeTables
            appearance3DOverrideFromTable = Nothing
            If tv.ModelTable.HasAppearance3DOverride Then
                appearance3DOverrideFromTable = tv.ModelTable.Appearance3DOverride
            End If

            For Each rowView In tv.InScopeRows
                'Use the row appearance3Doverride
                appearance3DOverride = Nothing
                If rowView.ModelRow.HasAppearance3DOverride Then
                    appearance3DOverride = rowView.ModelRow.Appearance3DOverride
                    ' add to dictionary
                    If appearanceDictionary.ContainsKey(appearance3DOverride) Then
                        appearanceDictionary(appearance3DOverride).Add(rowView)
                    Else
                        rowviews = New RowViewCollection
                        rowviews.Add(rowView)
                        appearanceDictionary.Add(appearance3DOverride, rowviews)
                    End If
                Else
                    ' use table appearance3Doverride
                    If appearance3DOverrideFromTable IsNot Nothing Then
                        ' add to dictionary
                        If appearanceDictionary.ContainsKey(appearance3DOverrideFromTable) Then
                            appearanceDictionary(appearance3DOverrideFromTable).Add(rowView)
                        Else
                            rowviewsModal = New RowViewCollection
                            rowviewsModal.Add(rowView)
                            appearanceDictionary.Add(appearance3DOverrideFromTable, rowviewsModal)
                        End If
                    End If
                End If
            Next
        Next

        ' When nothing has an override, no undo scope is opened and events are not suspended.
        If appearanceDictionary.Count > 0 Then

            modelview.SuspendEvents(True)
            CommandEngine.Create.BeginUndoScope()

            For Each appearance3D As Appearance3D In appearanceDictionary.Keys

                command = New SetRowViewAppearance(appearanceDictionary(appearance3D), appearance3D.Color, appearance3D.Transparency)
                CommandEngine.Create.DoModelViewCommandWithUndo(modelview, command)

            Next

            CommandEngine.Create.EndUndoScope()

            modelview.ResumeEvents(False)

        End If

    End Sub

    ''' <summary>
    ''' Asks for a target .xls file, proposing the active model's name without its extension, then
    ''' calls ExportToExcelFile and shows a success or failure message.
    ''' </summary>
    Private Sub ExportToExcel()

        Dim ex As Exception = Nothing
        Dim filename As String
        Dim sfd As New SaveFileDialog

        With sfd
            .AddExtension = True
            .Title = "Publish material data To 360optimi Excel"
            .FileName = StripFileExtension(_modelPlayer.ActiveModel.Name) + ".xls"
            .DefaultExt = "xls"
            .Filter = "Excel Workbook 97-2003|*.xls"
        End With

        If sfd.ShowDialog = DialogResult.OK Then
            filename = sfd.FileName
            If ExportToExcelFile(filename, ex) Then
                Messages.ShowInfo(sfd.Title, "Material data successfully exported", Broker.Frame)
            Else
                Messages.ShowError(sfd.Title, "Publishing To Excel failed. If you are overwriting an existing file, please make sure the file Is Not open in Excel And try again.", Broker.Frame)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes a single DATA sheet in Excel 97-2003 format. Row 0 holds fifteen fixed headers in
    ''' columns A to O plus one header per additional-data key, and each later row holds one
    ''' flattened material. Any exception, including a locked target file on Save, is caught and
    ''' returned through ex with a False result.
    ''' </summary>
    Private Function ExportToExcelFile(fileName As String, ByRef ex As Exception) As Boolean

        Try

            Dim workbook As New Workbook(WorkbookFormat.Excel97To2003)
            Dim worksheet As Worksheet = workbook.Worksheets.Add("DATA")

            worksheet.GetCell("A1").Value = RESULT_CLASS
            worksheet.GetCell("B1").Value = RESULT_IFCMATERIAL
            worksheet.GetCell("C1").Value = "QUANTITY"
            worksheet.GetCell("D1").Value = "QTY_TYPE"
            worksheet.GetCell("E1").Value = "AREA_M2"
            worksheet.GetCell("F1").Value = RESULT_THICKNESS
            worksheet.GetCell("G1").Value = "WARNINGS"
            worksheet.GetCell("H1").Value = "STRUCTURAL"
            worksheet.GetCell("I1").Value = "COMPOSITE"
            worksheet.GetCell("J1").Value = "TYPE"
            worksheet.GetCell("K1").Value = "ROLE"
            worksheet.GetCell("L1").Value = RESULT_FULL_NAME
            worksheet.GetCell("M1").Value = "EPDNUMBER"
            worksheet.GetCell("N1").Value = "VOLUME_M3"
            worksheet.GetCell("O1").Value = "SOLIDITY"


            ' Materials that compare equal are already merged by FlattenMaterials. When there are
            ' none, only the header row is saved.
            Dim allMaterials As List(Of MaterialSeltaDex) = FlattenMaterials()
            If allMaterials.Count > 0 Then

                ' Additional headers start at column index 15, right after SOLIDITY, in the key
                ' order of the first material's AdditionalData. The value loop below writes each
                ' material's values in that material's own enumeration order, so the columns line
                ' up only if every material lists the same keys in the same order.
                Dim colIndex As Integer = 15
                For Each kvp As KeyValuePair(Of String, String) In allMaterials.First.AdditionalData
                    worksheet.Rows(0).Cells(colIndex).Value = kvp.Key
                    colIndex += 1
                Next



                Dim rowIndex = 1
                For Each m As MaterialSeltaDex In allMaterials

                    worksheet.Rows(rowIndex).Cells(0).Value = m.Class
                    worksheet.Rows(rowIndex).Cells(1).Value = m.IfcMaterial
                    ' A quantity, area or thickness of zero or less leaves its cell empty instead
                    ' of writing 0.
                    If m.Quantity > 0 Then
                        worksheet.Rows(rowIndex).Cells(2).Value = m.Quantity
                    End If
                    worksheet.Rows(rowIndex).Cells(3).Value = m.QtyType
                    If m.Area > 0 Then
                        worksheet.Rows(rowIndex).Cells(4).Value = m.Area
                    End If
                    If m.Thickness > 0 Then
                        worksheet.Rows(rowIndex).Cells(5).Value = m.Thickness
                    End If
                    worksheet.Rows(rowIndex).Cells(6).Value = m.QuantitySuccess
                    worksheet.Rows(rowIndex).Cells(7).Value = m.Structural.ToString.ToUpper()
                    worksheet.Rows(rowIndex).Cells(8).Value = m.Composite

                    ' A single resolved type, or none, writes the plain Type. Several are joined
                    ' with semicolons; for example, A and B give A; B, because TrimEnd removes the
                    ' trailing semicolon and space.
                    If m.TypeResolved Is Nothing OrElse m.TypeResolved.Count = 1 Then
                        worksheet.Rows(rowIndex).Cells(9).Value = m.Type
                    Else
                        Dim tmpType As String = String.Empty
                        For Each s As String In m.TypeResolved
                            tmpType += s + "; "
                        Next
                        tmpType = tmpType.TrimEnd("; ".ToCharArray())
                        worksheet.Rows(rowIndex).Cells(9).Value = tmpType
                    End If

                    If m.RoleResolved Is Nothing OrElse m.RoleResolved.Count = 1 Then
                        worksheet.Rows(rowIndex).Cells(10).Value = m.Role
                    Else
                        Dim tmpRole As String = String.Empty
                        For Each s As String In m.RoleResolved
                            tmpRole += s + "; "
                        Next
                        tmpRole = tmpRole.TrimEnd("; ".ToCharArray())
                        worksheet.Rows(rowIndex).Cells(10).Value = tmpRole
                    End If


                    worksheet.Rows(rowIndex).Cells(11).Value = m.FullName
                    worksheet.Rows(rowIndex).Cells(12).Value = m.EPDNumber

                    ' VOLUME_M3 is filled only for M3 quantities above zero. A non-negative
                    ' Solidity scales the quantity as a percentage and writes it as text; for
                    ' example, solidity 80 and quantity 2.5 give 2. A negative Solidity writes the
                    ' raw quantity.
                    If m.QtyType = "M3" AndAlso m.Quantity > 0 Then

                        If m.Solidity >= 0 Then
                            worksheet.Rows(rowIndex).Cells(13).Value = ((m.Solidity / 100) * m.Quantity).ToString
                        Else
                            worksheet.Rows(rowIndex).Cells(13).Value = m.Quantity
                        End If

                    End If
                    ' A negative Solidity leaves the SOLIDITY cell empty.
                    If m.Solidity >= 0 Then
                        worksheet.Rows(rowIndex).Cells(14).Value = m.Solidity.ToString
                    End If

                    ' When AdditionalDataResolved is present, it replaces AdditionalData, and
                    ' multi-valued entries are joined with semicolons in the same way as TYPE and
                    ' ROLE.
                    colIndex = 15
                    ' If multiple values have been resolved
                    If m.AdditionalDataResolved Is Nothing Then
                        For Each kvp As KeyValuePair(Of String, String) In m.AdditionalData
                            worksheet.Rows(rowIndex).Cells(colIndex).Value = kvp.Value
                            colIndex += 1
                        Next
                    Else
                        For Each kvp As KeyValuePair(Of String, List(Of String)) In m.AdditionalDataResolved
                            If kvp.Value.Count = 1 Then
                                worksheet.Rows(rowIndex).Cells(colIndex).Value = kvp.Value.Item(0)
                            Else
                                Dim tmpValue As String = String.Empty
                                For Each s As String In kvp.Value
                                    tmpValue += s + "; "
                                Next
                                tmpValue = tmpValue.TrimEnd("; ".ToCharArray())
                                worksheet.Rows(rowIndex).Cells(colIndex).Value = tmpValue
                            End If
                            colIndex += 1
                        Next
                    End If

                    rowIndex += 1
                Next

            End If

            ' A locked or unwritable target makes Save throw, which lands in the catch below.
            workbook.Save(fileName, Nothing)

            Return True

        Catch exx As Exception
            ex = exx
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the file name part without its last extension; for example, a.b.ifc gives a.b.
    ''' Nothing or an empty name gives an empty string.
    ''' </summary>
    Friend Shared Function StripFileExtension(name As String) As String

        ' If there is no name return empty string
        If String.IsNullOrEmpty(name) = True Then

            Return String.Empty

        Else

            Dim fi As New System.IO.FileInfo(name)

            Dim filenameWithoutExtension As String = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)

            Return filenameWithoutExtension

        End If

    End Function


    ''' <summary>
    ''' Builds one MaterialSeltaDex per in-scope row of the SELTATOR:MAT table, passing the
    ''' filtered-in columns classified SELTATOR:CLASSIFICATION:ADDITIONAL and the quantity-source
    ''' flag.
    ''' </summary>
    Private Function FlattenMaterials() As List(Of MaterialSeltaDex)

        ' Rows that compare equal as MaterialSeltaDex are merged, through its Add, into the
        ' first one seen. Equality is defined by that class.
        Dim compositeMaterial As MaterialSeltaDex = Nothing
        Dim dicFlattenMaterials As New Dictionary(Of MaterialSeltaDex, MaterialSeltaDex)
        Dim simpleMaterial As MaterialSeltaDex
        Dim materialTableView As TableView = InScopeTables("SELTATOR:MAT")

        ' Collect all additional columns
        Dim additionalColumns As New List(Of ColumnView)

        For Each columnView As ColumnView In materialTableView.FilteredInColumns


            If columnView.ModelColumn.Classifications.Contains("SELTATOR:CLASSIFICATION:ADDITIONAL") Then

                additionalColumns.Add(columnView)

            End If
        Next

        For Each rowview As RowView In materialTableView.InScopeRows

            simpleMaterial = New MaterialSeltaDex(rowview, additionalColumns, _publishIfcQuantities)

            ' The dictionary maps each distinct material to itself, so TryGetValue returns the
            ' first equal instance already stored, and that instance absorbs the new one through
            ' Add.
            If dicFlattenMaterials.TryGetValue(simpleMaterial, compositeMaterial) Then
                compositeMaterial.Add(simpleMaterial)
            Else
                dicFlattenMaterials.Add(simpleMaterial, simpleMaterial)
            End If

        Next

        Dim theList As New List(Of MaterialSeltaDex)

        For Each pair As KeyValuePair(Of MaterialSeltaDex, MaterialSeltaDex) In dicFlattenMaterials

            theList.Add(pair.Value)

        Next

        Return theList

    End Function


    ''' <summary>
    ''' Exports the flattened materials to a temporary .xls file and uploads it through
    ''' TryUploadToWebServiceDirect with APICalculation FALSE. On success, it opens the configured
    ''' commit URL with its tokens filled in. Errors are shown in message boxes, and once the export
    ''' has succeeded the temporary file is deleted after the attempt.
    ''' </summary>
    Private Function TryUploadToWebService() As Boolean

        Dim UploadOK As Boolean = False
        Dim ex As Exception = Nothing

        Dim tmpDir = DataCube.Cube.GetTempFolder(True)

        Dim newDir = String.Format("{0}{1}", tmpDir, SELTADEX_TEMP_FOLDER)

        ' Make sure tmp folder exists
        CreateFolderIfMissing(newDir, True)

        ' The result of CreateFolderIfMissing is not used; the folder's existence is checked
        ' directly here.
        If System.IO.Directory.Exists(newDir) Then

            ' GUID-based names keep repeated exports from overwriting each other in the temporary
            ' folder.
            Dim fileGuid = Guid.NewGuid()
            Dim fileNameResults As String
            Dim fileFullPath As String

            fileNameResults = String.Format("{0}.xls", fileGuid)
            fileFullPath = String.Format("{0}\{1}", newDir, fileNameResults)

            ' fileGuid is reassigned here, so the file token sent below is the stem of the second
            ' file name, not of the uploaded file.
            fileGuid = Guid.NewGuid()
            Dim fileNameFull As String = String.Format("{0}.xls", fileGuid)
            Dim fileFullPathRes As String = String.Empty
            fileFullPathRes = String.Format("{0}\{1}", newDir, fileNameFull)


            ' first flatten the data into one file 
            If ExportToExcelFile(fileFullPath, ex) Then

                Dim settings = New OneClickSettings

                If TryLoadSeltaDexSettingsFromFile(settings) Then

                    Try
                        Dim ReturnValue As String = String.Empty
                        ' Passes False for APICalculation, so the form field is sent as FALSE.
                        If TryUploadToWebServiceDirect(settings, fileFullPath, fileFullPathRes, fileNameResults, fileGuid.ToString, False, ReturnValue) Then
                            Dim tmp As String
                            tmp = settings.commitUrl
                            ' The commit URL contains literal tokens that are replaced in turn:
                            ' the upload's return value, the host application version, the packed
                            ' add-on version, the template version and the HTML-encoded
                            ' originating-system name.
                            tmp = tmp.Replace("IMPORT_FILE_WITH_PATH", ReturnValue)
                            tmp = tmp.Replace("SB_VERSION", Datacubist.simplebim.Developer.Core.Application.Version.ToString)
                            Dim addonVersionInteger As Integer
                            Dim addonVersion As Datacubist.simplebim.Developer.Core.Version = Broker.Frame.ModuleLoader.GetDesktopAddonInfo(New Guid(Constants.ADDON_GUID)).Version
                            addonVersionInteger = addonVersion.Major * 100 * 100 * 100 + addonVersion.Minor * 100 * 100 + addonVersion.Build * 100 + addonVersion.Revision
                            tmp = tmp.Replace("ADDON_VERSION", addonVersionInteger.ToString)
                            tmp = tmp.Replace("TEMPLATE_VERSION", GetTemplateVersion.ToString)
                            Dim originatingSystem As String = "SimpleBim"
                            tmp = tmp.Replace("ORIGINATING_SYSTEM", System.Web.HttpUtility.HtmlEncode(originatingSystem))
                            ' The access token is appended as a query parameter only after a
                            ' successful TryLogin.
                            If _loggedin AndAlso _loginResults IsNot Nothing Then
                                tmp = tmp + "&bearerToken=" + _loginResults.access_token
                            End If
                            ' Process.Start hands the URL to the shell, which opens it with the
                            ' default browser.
                            System.Diagnostics.Process.Start(tmp)
                            UploadOK = True
                        End If
                    Catch exx As Exception
                        Messages.ShowError("SeltaDex®", String.Format("SeltaDex® failed with the following message:  {0}", exx.Message), Editor.Desktop.Common.Broker.Frame)
                    End Try
                Else
                    Messages.ShowError("SeltaDex® ", "SeltaDex® failed to read connection information from settings file", Editor.Desktop.Common.Broker.Frame)
                End If


                ' Runs after both the success and failure paths of the upload. File.Delete does
                ' not throw when the file is already gone.
                System.IO.File.Delete(fileFullPath)

            Else
                Messages.ShowError("SeltaDex®", String.Format("SeltaDex® failed to create temporary file with the following message: {0}", ex.Message), Editor.Desktop.Common.Broker.Frame)
                Return False
            End If

        Else
            Messages.ShowError("SeltaDex®", String.Format("SeltaDex® failed. Unable to create or access folder for temporary files: {0}", newDir), Editor.Desktop.Common.Broker.Frame)
            Return False
        End If

        Return UploadOK

    End Function


    ''' <summary>
    ''' Does the same temporary export as TryUploadToWebService, but uploads through
    ''' TryUploadToWebServiceDirectWithDownload, which asks the service to calculate and then
    ''' downloads and imports the results workbook. login tells that method whether a login flow
    ''' already controls the progress display, and trackProgress is the value it then uses. The
    ''' temporary export is deleted afterwards if it still exists.
    ''' </summary>
    Private Function TryUploadToAndDownloadFromWebService(login As Boolean, trackProgress As Boolean) As Boolean

        Dim UploadOK As Boolean = False
        Dim ex As Exception = Nothing

        Dim tmpDir = DataCube.Cube.GetTempFolder(True)

        Dim newDir = String.Format("{0}{1}", tmpDir, SELTADEX_TEMP_FOLDER)

        ' Make sure tmp folder exists
        CreateFolderIfMissing(newDir, True)

        If System.IO.Directory.Exists(newDir) Then

            Dim fileGuid = Guid.NewGuid()
            Dim fileNameResults As String
            Dim fileFullPath As String

            fileNameResults = String.Format("{0}.xls", fileGuid)
            fileFullPath = String.Format("{0}\{1}", newDir, fileNameResults)

            fileGuid = Guid.NewGuid()
            Dim fileNameFull As String = String.Format("{0}.xls", fileGuid)
            Dim fileFullPathRes As String = String.Empty
            fileFullPathRes = String.Format("{0}\{1}", newDir, fileNameFull)


            ' first flatten the data into one file 
            If ExportToExcelFile(fileFullPath, ex) Then

                Dim settings = New OneClickSettings

                If TryLoadSeltaDexSettingsFromFile(settings) Then

                    Try
                        Dim ReturnValue As String = String.Empty
                        If TryUploadToWebServiceDirectWithDownload(settings, fileFullPath, fileFullPathRes, fileNameResults, fileGuid.ToString, login, trackProgress, ReturnValue) Then
                            UploadOK = True
                        End If
                    Catch exx As Exception
                        Messages.ShowError("SeltaDex®", String.Format("SeltaDex® failed with the following message:  {0}", exx.Message), Editor.Desktop.Common.Broker.Frame)
                    End Try
                Else
                    Messages.ShowError("SeltaDex® ", "SeltaDex® failed to read connection information from settings file", Editor.Desktop.Common.Broker.Frame)
                End If

                If Not String.IsNullOrEmpty(fileFullPath) Then
                    Dim fi As New System.IO.FileInfo(fileFullPath)
                    If fi.Exists Then
                        System.IO.File.Delete(fileFullPath)
                    End If
                End If


            Else
                Messages.ShowError("SeltaDex®", String.Format("SeltaDex® failed to create temporary file with the following message: {0}", ex.Message), Editor.Desktop.Common.Broker.Frame)
                Return False
            End If

        Else
            Messages.ShowError("SeltaDex®", String.Format("SeltaDex® failed. Unable to create or access folder for temporary files: {0}", newDir), Editor.Desktop.Common.Broker.Frame)
            Return False
        End If

        Return UploadOK

    End Function

    ''' <summary>
    ''' Validates the settings file, then logs in with the text from the ribbon's username and
    ''' password boxes. On success it immediately uploads, calculates and imports results, sharing
    ''' its progress display with that call, and enables the result buttons. On failure it disables
    ''' them. The return value reflects only the login, not the upload.
    ''' </summary>
    Private Function TryLogin() As Boolean

        Dim settings = New OneClickSettings

        Dim LoginOk As Boolean = False

        Dim trackProgress As Boolean = False

        If Not TryLoadSeltaDexSettingsFromFile(settings) Then
            Messages.ShowError("SeltaDex® ", "SeltaDex® failed to read connection information from settings file", Editor.Desktop.Common.Broker.Frame)
            Return False
        End If

        OptimiWebServiceAPI.ApiUrlLogin = settings.loginUrl

        ' Progress is started here, and finished below, only when no other operation already has
        ' it running.
        If Progress.IsRunning Then
            ' No, progress was interrupted!
            trackProgress = False
        Else
            trackProgress = True
            Progress.Start("Uploading and downloading data", 100)
            Progress.Info = "Login"
            Progress.Forward(10)
        End If

        ' The text boxes are Shared fields created in GetRibbonTabs, so they must exist before
        ' this line runs.
        If OptimiWebServiceAPI.TryLogin(_loginResults, _usernameInput.Text, _passwordInput.Text, settings) Then
            _loggedin = True
            ' The result of the upload and download is ignored; only the login decides LoginOk.
            TryUploadToAndDownloadFromWebService(True, trackProgress)
            EnableResultButtons(True)
            LoginOk = True
        Else
            _loggedin = False
        End If

        If trackProgress Then
            Progress.Done()
        End If

        If Not LoginOk Then
            EnableResultButtons(False)
            _loggedin = False
            Return False
        End If


        Return True

    End Function

    ''' <summary>
    ''' Each button is checked for Nothing because the buttons exist only after GetRibbonTabs has
    ''' built them.
    ''' </summary>
    Private Sub EnableResultButtons(enable As Boolean)
        If _buttonPublishResults IsNot Nothing Then
            _buttonPublishResults.Enabled = enable
        End If
        If _buttonVisualize IsNot Nothing Then
            _buttonVisualize.Enabled = enable
        End If
        If _buttonSelectImpact IsNot Nothing Then
            _buttonSelectImpact.Enabled = enable
        End If
        If _buttonSelectIntensity IsNot Nothing Then
            _buttonSelectIntensity.Enabled = enable
        End If
        If _buttonSelectStatus IsNot Nothing Then
            _buttonSelectStatus.Enabled = enable
        End If
        If _buttonMaterialDetails IsNot Nothing Then
            _buttonMaterialDetails.Enabled = enable
        End If
    End Sub

    ''' <summary>
    ''' Sets the API's base and login URLs from the settings; these are set on the
    ''' OptimiWebServiceAPI type and persist for later calls. It then posts the workbook as the
    ''' importFile form field with the Excel 97-2003 MIME type. The form also carries the file
    ''' token, a fixed security token, the APICalculation flag as TRUE or FALSE, the lcaMaterials
    ''' indicator and APINoFiltering TRUE. The API fills returnValue, which the caller puts into the
    ''' commit URL.
    ''' </summary>
    Private Function TryUploadToWebServiceDirect(settings As OneClickSettings, fileFullPath As String, fileFullPathResults As String, fileName As String, fileToken As String, APICalculation As Boolean, ByRef returnValue As String) As Boolean

        OptimiWebServiceAPI.ApiUrlBase = settings.postUrl
        OptimiWebServiceAPI.ApiUrlLogin = settings.loginUrl

        Dim ret As Boolean = False


        Dim configuration As New Specialized.NameValueCollection()
        Dim securityToken As String
        securityToken = "<SECURITY_TOKEN>"
        configuration.Add("fileToken", fileToken)
        configuration.Add("securityToken", securityToken)

        If APICalculation Then
            configuration.Add("APICalculation", "TRUE")
        Else
            configuration.Add("APICalculation", "FALSE")
        End If

        configuration.Add("APIIndicator", "lcaMaterials")
        configuration.Add("APINoFiltering", "TRUE")

        ret = OptimiWebServiceAPI.TryAddModel(configuration, fileFullPath, fileName, "importFile", "application/vnd.ms-excel", _loginResults, settings, returnValue)


        Return ret

    End Function

    ' Login to API if not logged
    Private Function TryUploadToWebServiceDirectWithDownload(settings As OneClickSettings, fileFullPath As String, fileFullPathResults As String, fileName As String, fileToken As String, login As Boolean, trackProgressLogin As Boolean, ByRef returnValue As String) As Boolean

        ' Posts the workbook with APICalculation TRUE. When the upload is accepted, it waits for
        ' the results, downloads them into fileFullPathResults, imports them and deletes the
        ' downloaded file, ignoring any delete error. Nothing is sent unless _loggedin is True;
        ' otherwise it returns False. The return value reports the upload only, not the download
        ' or the import.
        OptimiWebServiceAPI.ApiUrlBase = settings.postUrl
        OptimiWebServiceAPI.ApiUrlLogin = settings.loginUrl

        Dim ret As Boolean = False
        Dim trackProgress As Boolean

        ' A login flow passes login True together with its own progress decision. Otherwise, this
        ' method starts progress itself unless another operation is already running it.
        If Not login Then
            If Progress.IsRunning Then
                ' No, progress was interrupted!
                trackProgress = False
            Else
                trackProgress = True
                Progress.Start("Uploading and downloading data", 100)
                Progress.Forward(10)
            End If
        Else
            trackProgress = trackProgressLogin
        End If


        If _loggedin Then

            Dim configuration As New Specialized.NameValueCollection()
            Dim securityToken As String
            securityToken = "<SECURITY_TOKEN>"
            configuration.Add("fileToken", fileToken)
            configuration.Add("securityToken", securityToken)

            configuration.Add("APICalculation", "TRUE")

            configuration.Add("APIIndicator", "lcaMaterials")
            configuration.Add("APINoFiltering", "TRUE")

            If trackProgress Then
                Progress.Info = "Sending"
                Progress.Forward(20)
            End If

            ret = OptimiWebServiceAPI.TryAddModel(configuration, fileFullPath, fileName, "importFile", "application/vnd.ms-excel", _loginResults, settings, returnValue)


            If ret Then

                Dim downloadOK As Boolean = False
                Dim HttpStatusCode As Integer = Integer.MinValue

                If trackProgress Then
                    Progress.Forward(10)
                    Progress.Info = "Waiting for the results"
                End If

                ' Downloads into the second temporary path, which the import below reads.
                downloadOK = OptimiWebServiceAPI.TryGetResults(settings, fileToken, securityToken, fileFullPathResults, _loginResults, trackProgress, HttpStatusCode)

                If downloadOK Then
                    ' The import replaces the results groups and recomputes the derived properties
                    ' before the downloaded file is deleted.
                    ImportResultsFromExcel(fileFullPathResults)
                    Try
                        System.IO.File.Delete(fileFullPathResults)
                    Catch ex As Exception

                    End Try

                End If

            End If
        End If


        If trackProgress Then
            Progress.Done()
        End If


        Return ret

    End Function

    ''' <summary>
    ''' Returns False without touching the disk when create is False. Otherwise it creates the
    ''' folder if needed and reports whether it exists afterwards. CreateDirectory throws on an
    ''' invalid or inaccessible path, and that exception is not caught here.
    ''' </summary>
    Private Function CreateFolderIfMissing(ByVal Path As String, create As Boolean) As Boolean

        If Not create Then Return False

        Dim dirInfo As New System.IO.DirectoryInfo(Path)

        If Not dirInfo.Exists Then
            System.IO.Directory.CreateDirectory(Path)
            dirInfo = New System.IO.DirectoryInfo(Path)

            Return dirInfo.Exists

        End If

        Return True

    End Function


    ''' <summary>
    ''' Opens the help URL from the settings file with an originatingSystem query parameter
    ''' appended, which assumes the configured URL has no query string of its own. If the settings
    ''' file fails validation, an error is shown instead.
    ''' </summary>
    Private Sub GotoToWebSite()

        Dim settings = New OneClickSettings

        If Not TryLoadSeltaDexSettingsFromFile(settings) Then
            Messages.ShowError("SeltaDex®", "SeltaDex® failed to read settings file", Editor.Desktop.Common.Broker.Frame)
            Return
        End If

        Dim url = settings.helpUrl & "?originatingSystem=SimpleBim"
        System.Diagnostics.Process.Start(url)

    End Sub


    ''' <summary>
    ''' Reads the Help, Upload and Error sections of SeltaDex.ini into settings, copying each key
    ''' that is found. Returns True only when all ten required values are non-blank; the Material
    ''' URL and load_manually are optional. Values found before a failure stay in the object, so a
    ''' False result can leave it partly filled. Any exception also yields False.
    ''' </summary>
    Private Function TryLoadSeltaDexSettingsFromFile(ByRef settings As OneClickSettings) As Boolean

        Dim configSettingFile As ModuleConfiguration = Nothing
        Dim helpUrl As String = Nothing
        Dim uploadUrl As String = Nothing
        Dim commitUrl As String = Nothing
        Dim getUrl As String = Nothing
        Dim loginUrl As String = Nothing
        Dim errorUrl As String = Nothing
        Dim failedLoginUrl As String = Nothing
        Dim noLicenseUrl As String = Nothing
        Dim loadManually As String = Nothing
        Dim errorMessage As String = Nothing
        Dim errorMessageLogin As String = Nothing
        Dim materialDetailsUrl As String = Nothing

        Try

            ' The INI path is fixed relative to the application directory.
            Dim path As String = My.Application.Info.DirectoryPath + "\Modules"
            Dim settingFileInfo As New System.IO.FileInfo(path + "\SeltaDex.ini")

            configSettingFile = New ModuleConfiguration()
            If Editor.Core.Common.Tools.TryReadConfigurationFromIniFile(settingFileInfo.FullName, "Help", configSettingFile) Then
                If configSettingFile.TryGetValue("URL", helpUrl) Then
                    settings.helpUrl = helpUrl
                End If
            End If

            If Editor.Core.Common.Tools.TryReadConfigurationFromIniFile(settingFileInfo.FullName, "Upload", configSettingFile) Then
                If configSettingFile.TryGetValue("Post", uploadUrl) Then
                    settings.postUrl = uploadUrl
                End If

                If configSettingFile.TryGetValue("Get", getUrl) Then
                    settings.getUrl = getUrl
                End If

                If configSettingFile.TryGetValue("Commit", commitUrl) Then
                    settings.commitUrl = commitUrl
                End If

                If configSettingFile.TryGetValue("Login", loginUrl) Then
                    settings.loginUrl = loginUrl
                End If

                If configSettingFile.TryGetValue("failed_login_redirect_page", failedLoginUrl) Then
                    settings.failedLoginUrl = failedLoginUrl
                End If

                If configSettingFile.TryGetValue("no_license_redirect_page", noLicenseUrl) Then
                    settings.noLicenseUrl = noLicenseUrl
                End If

                If configSettingFile.TryGetValue("Material", materialDetailsUrl) Then
                    settings.materialDetailsUrl = materialDetailsUrl
                End If

                ' Only TRUE, in any letter case, enables manual loading. Any other text sets
                ' False, and a missing key leaves the field unchanged.
                If configSettingFile.TryGetValue("load_manually", loadManually) Then
                    If loadManually.ToUpper() = "TRUE" Then
                        settings.loadManually = True
                    Else
                        settings.loadManually = False
                    End If
                End If
            End If

            If Editor.Core.Common.Tools.TryReadConfigurationFromIniFile(settingFileInfo.FullName, "Error", configSettingFile) Then
                If configSettingFile.TryGetValue("ErrorUrl", errorUrl) Then
                    settings.errorUrl = errorUrl
                End If
                If configSettingFile.TryGetValue("ErrorMessage", errorMessage) Then
                    settings.errorMessage = errorMessage
                End If
                If configSettingFile.TryGetValue("ErrorMessageLogin", errorMessageLogin) Then
                    settings.errorMessageLogin = errorMessageLogin
                End If
            End If


            ' The ten required values are checked from the local variables, so a key absent from
            ' the file fails validation even if settings already held a value for it.
            If Not String.IsNullOrWhiteSpace(helpUrl) AndAlso
            Not String.IsNullOrWhiteSpace(uploadUrl) AndAlso
            Not String.IsNullOrWhiteSpace(commitUrl) AndAlso
            Not String.IsNullOrWhiteSpace(loginUrl) AndAlso
            Not String.IsNullOrWhiteSpace(errorUrl) AndAlso
            Not String.IsNullOrWhiteSpace(errorMessage) AndAlso
            Not String.IsNullOrWhiteSpace(getUrl) AndAlso
            Not String.IsNullOrWhiteSpace(failedLoginUrl) AndAlso
            Not String.IsNullOrWhiteSpace(noLicenseUrl) AndAlso
            Not String.IsNullOrWhiteSpace(errorMessageLogin) Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Variant that returns eight of the same values through ByRef arguments. Each argument is
    ''' written as soon as its key is found, and on success all eight are written again from the
    ''' values just read. Returns False when any checked value is blank or reading throws.
    ''' </summary>
    Private Function TryLoadSeltaDexSettingsFromFile(ByRef helpUrl As String, ByRef postUrl As String, ByRef commitUrl As String, ByRef loginUrl As String, ByRef getUrl As String, ByRef errorUrl As String, ByRef errorMessage As String, ByRef errorMessageLogin As String) As Boolean

        Dim configSettingFile As ModuleConfiguration = Nothing
        Dim helpUrl2 As String = Nothing
        Dim uploadUrl As String = Nothing
        Dim commitUrl2 As String = Nothing
        Dim getUrl2 As String = Nothing
        Dim loginUrl2 As String = Nothing
        Dim errorUrl2 As String = Nothing
        Dim errorMessage2 As String = Nothing
        Dim errorMessageLogin2 As String = Nothing

        Try

            Dim path As String = My.Application.Info.DirectoryPath + "\Modules"
            Dim settingFileInfo As New System.IO.FileInfo(path + "\SeltaDex.ini")

            configSettingFile = New ModuleConfiguration()
            If Editor.Core.Common.Tools.TryReadConfigurationFromIniFile(settingFileInfo.FullName, "Help", configSettingFile) Then
                If configSettingFile.TryGetValue("URL", helpUrl2) Then
                    helpUrl = helpUrl2
                End If
            End If

            If Editor.Core.Common.Tools.TryReadConfigurationFromIniFile(settingFileInfo.FullName, "Upload", configSettingFile) Then
                If configSettingFile.TryGetValue("Post", uploadUrl) Then
                    postUrl = uploadUrl
                End If

                If configSettingFile.TryGetValue("Get", getUrl2) Then
                    getUrl = getUrl2
                End If

                If configSettingFile.TryGetValue("Commit", commitUrl2) Then
                    commitUrl = commitUrl2
                End If

                If configSettingFile.TryGetValue("Login", loginUrl2) Then
                    loginUrl = loginUrl2
                End If

            End If

            If Editor.Core.Common.Tools.TryReadConfigurationFromIniFile(settingFileInfo.FullName, "Error", configSettingFile) Then
                If configSettingFile.TryGetValue("ErrorUrl", errorUrl2) Then
                    errorUrl = errorUrl2
                End If
                If configSettingFile.TryGetValue("ErrorMessage", errorMessage2) Then
                    errorMessage = errorMessage2
                End If
                If configSettingFile.TryGetValue("ErrorMessageLogin", errorMessageLogin2) Then
                    errorMessageLogin = errorMessageLogin2
                End If
            End If

            If Not String.IsNullOrWhiteSpace(helpUrl) AndAlso Not String.IsNullOrWhiteSpace(postUrl) AndAlso Not String.IsNullOrWhiteSpace(commitUrl) AndAlso Not String.IsNullOrWhiteSpace(loginUrl2) AndAlso Not String.IsNullOrWhiteSpace(errorUrl2) AndAlso Not String.IsNullOrWhiteSpace(errorMessage2) AndAlso Not String.IsNullOrWhiteSpace(getUrl2) AndAlso Not String.IsNullOrWhiteSpace(errorMessageLogin2) Then
                helpUrl = helpUrl2
                postUrl = uploadUrl
                getUrl = getUrl2
                commitUrl = commitUrl2
                loginUrl = loginUrl2
                errorUrl = errorUrl2
                errorMessage = errorMessage2
                errorMessageLogin = errorMessageLogin2
                Return True
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up the SELTATOR:SELTADEX template, the same key set as ImportTemplateKey in
    ''' AfterCreateTables, and returns its version parsed as an integer. -1 means the version text
    ''' is not an integer, and -2 means no such template is loaded. The value replaces
    ''' TEMPLATE_VERSION in the commit URL.
    ''' </summary>
    Private Function GetTemplateVersion() As Integer


        Dim templateVersion As Integer


        ' Returns on the first template whose Key matches.
        For Each kvp As KeyValuePair(Of String, TemplateInfo) In TemplateEngine.Templates

            Dim t = kvp.Value

            If t.Key = "SELTATOR:SELTADEX" Then

                If Integer.TryParse(t.Version, templateVersion) Then
                    Return templateVersion
                Else
                    Return -1
                End If
            End If

        Next

        Return -2

    End Function


    ''' <summary>
    ''' Interactive entry point: asks for one .xls file, imports it, and enables the result buttons.
    ''' Cancelling the dialog changes nothing. The buttons are enabled even when the import showed
    ''' an error.
    ''' </summary>
    Private Sub ImportResultsFromExcel()

        Dim title As String = "Import SeltaDex results from an Excel file"
        Dim wrkDialog As New OpenFileDialog

        With wrkDialog
            .Title = title
            .FileName = String.Empty
            .DefaultExt = "xls"
            .Filter = "Excel 97-2003 Workbook|*.xls"
            .FilterIndex = 0
            .Multiselect = False
        End With

        If wrkDialog.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        Dim filePath As String = wrkDialog.FileName

        ImportResultsFromExcel(filePath)

        EnableResultButtons(True)

        Return

    End Sub


    ''' <summary>
    ''' Reads the first sheet of a results workbook into MaterialResult objects. It then replaces
    ''' every group under the results classification with one manual group per result, plus an
    ''' Ignored group for material rows that no result matched, and writes the result values as
    ''' group properties. Finally, it derives impact percentages and intensity clusters. Read errors
    ''' show a message and return before the model is touched.
    ''' </summary>
    Private Sub ImportResultsFromExcel(filepath As String)

        Dim title As String = "Import SeltaDex results from an Excel file"
        Dim result As MaterialResult
        Dim resultCollection As List(Of MaterialResult) = Nothing

        Try

            ' Only the first worksheet is read.
            Dim workbook As Workbook = Workbook.Load(filepath, Nothing)
            Dim worksheet As Worksheet = workbook.Worksheets.Item(0)

            ' Lets check the header line
            Dim columnDictonary = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ' Every required header starts at column 100, so the values of a header missing from
            ' the sheet are read from column index 100. The dictionary ignores case, so a header
            ' written as class still maps to CLASS.
            columnDictonary.Add(RESULT_CLASS, 100) : columnDictonary.Add(RESULT_IFCMATERIAL, 100)
            columnDictonary.Add(RESULT_THICKNESS, 100) : columnDictonary.Add(RESULT_STATUS, 100)
            columnDictonary.Add(RESULT_ABSOLUTE, 100) : columnDictonary.Add(RESULT_BY_VOLUME, 100)
            columnDictonary.Add(RESULT_DETAILS, 100) : columnDictonary.Add(RESULT_DATA_ID, 100)
            columnDictonary.Add(RESULT_FULL_NAME, 100) : columnDictonary.Add(RESULT_EPD_NUMBER, 100)

            Dim offset As Integer = 0
            Dim lineNumber As Integer = 0
            Dim columnName As String

            ' Header scanning stops at the first empty cell in row 0, so headers after a gap are
            ' not seen. Each header found records its column; for example, CLASS in the third cell
            ' sets CLASS to 2. Unknown headers are added with their column.
            While worksheet.Rows.Item(lineNumber).Cells.Item(offset).Value IsNot Nothing
                columnName = worksheet.Rows.Item(lineNumber).Cells.Item(offset).Value.ToString.Trim
                If columnDictonary.ContainsKey(columnName) Then
                    columnDictonary(columnName) = offset
                Else
                    columnDictonary.Add(columnName, offset)
                End If
                offset += 1
            End While

            resultCollection = New List(Of MaterialResult)

            lineNumber = 1

            Dim getFullName As Boolean = columnDictonary.ContainsKey(RESULT_FULL_NAME)
            Dim getEPDNumber As Boolean = columnDictonary.ContainsKey(RESULT_EPD_NUMBER)

            ' Data rows start at row 1 and continue until the CLASS cell is empty, so a blank
            ' class ends the import at that row.
            While worksheet.Rows.Item(lineNumber).Cells.Item(columnDictonary(RESULT_CLASS)).Value IsNot Nothing

                Dim row As WorksheetRow = worksheet.Rows.Item(lineNumber)

                Dim FullName As String = String.Empty
                Dim EpdNumber As String = String.Empty

                If getFullName Then
                    FullName = GetExcelString(row.Cells(columnDictonary(RESULT_FULL_NAME)))
                End If
                If getEPDNumber Then
                    EpdNumber = GetExcelString(row.Cells(columnDictonary(RESULT_EPD_NUMBER)))
                End If

                ' Numbers go through GetExcelDouble, which yields Nothing for empty or unparsable
                ' cells. Strings become empty when their cell is empty.
                result = New MaterialResult(GetExcelString(row.Cells(columnDictonary(RESULT_CLASS))),
                                          GetExcelString(row.Cells(columnDictonary(RESULT_IFCMATERIAL))),
                                         GetExcelDouble(row.Cells(columnDictonary(RESULT_THICKNESS))),
                                         GetExcelString(row.Cells(columnDictonary(RESULT_STATUS))),
                                         GetExcelDouble(row.Cells(columnDictonary(RESULT_ABSOLUTE))),
                                         GetExcelDouble(row.Cells(columnDictonary(RESULT_BY_VOLUME))),
                                         GetExcelString(row.Cells(columnDictonary(RESULT_DATA_ID))), FullName, EpdNumber)

                resultCollection.Add(result)

                lineNumber += 1

            End While

        Catch ex As IO.IOException

            ' An IOException, such as a sharing violation from a file that is open elsewhere, gets
            ' the file-format and closed-file advice. Any other exception is reported as an
            ' invalid structure.
            Messages.ShowError(title, "Sorry, failed to open the specified Excel file. Please try again after making sure the Excel file is saved as 'Excel 97-2003 Workbook (*.xls)' and the file is not open in Excel.", Editor.Desktop.Common.Broker.Frame)
            Return
        Catch ex As Exception
            Messages.ShowError(title, "Sorry, failed to open the specified Excel file. The structure of the file is probably invalid.", Editor.Desktop.Common.Broker.Frame)
            Return
        End Try

        Dim resultClassification As ClassificationBase = Nothing

        ' Must run before groups are added, because it ensures that the classification and its
        ' property columns exist.
        resultClassification = GetOrAddResultsClassification()

        Dim identityBelongsTo As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:BELONGS_TO_CLASS")
        Dim identityMaterialName As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:MATERIAL_NAME")
        Dim identityFullName As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:FULL_NAME_SELTADEX")
        Dim identityAbsolute As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:ABSOLUTE")
        Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
        Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
        Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
        Dim identityEPDNumber As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:EPDNUMBER")

        'Remove old rows before doing new import
        Dim resultClassificationGroups = MyBase._model.Groups.GetGroupsByClassification(resultClassification, True)

        ' Copied to a list before removal, so the loop does not enumerate the collection it
        ' changes. Removal drops every group of the previous import, including the old Ignored
        ' group, so results do not accumulate across imports.
        Dim groupsList As List(Of RowGroupBase) = New List(Of RowGroupBase)
        For Each group As RowGroupBase In resultClassificationGroups
            groupsList.Add(group)
        Next

        For Each group As RowGroupBase In groupsList
            MyBase._model.Groups.Remove(group.Key)

        Next
        groupsList.Clear()

        groupsList = Nothing

        'Save the list of rows that where used in the last import
        Dim rowCollectionIgnore = New RowCollection
        Dim rowCollectionImported = New RowCollection

        ' Modifications for DETAILS and SELTATOR:MAT rows
        _matIdDic = New Dictionary(Of Row, String)()
        ' Set when any result carries an EPD number or a full name. It is then passed to GetRows
        ' for every result, not only for those results.
        Dim getPackages As Boolean = False

        For Each materialResult As MaterialResult In resultCollection
            If Not String.IsNullOrEmpty(materialResult.EPDNumber) OrElse Not String.IsNullOrEmpty(materialResult.FullName) Then
                getPackages = True
                Exit For
            End If
        Next


        For Each materialResult As MaterialResult In resultCollection

            ' GetRows decides which model rows a result applies to. Those rows become the members
            ' of a new manual group and also count as imported for the Ignored check below.
            Dim rowCollection As RowCollection = materialResult.GetRows(_model, _publishIfcQuantities, getPackages)

            rowCollectionImported.Merge(rowCollection)

            ' Named by the result using the model's length unit, then filled with the matched rows
            ' and tagged with the class, material name, values, full name and EPD number.
            Dim resultGroup As RowGroupBase = _model.Groups.Add(materialResult.Name(_model.Units.LengthUnit), RowGroupType.Manual, resultClassification)

            DirectCast(resultGroup, ManualRowGroup).SetRows(rowCollection)

            resultGroup.GroupProperties.TrySetValue(identityBelongsTo, New StringValue(materialResult.Class))
            resultGroup.GroupProperties.TrySetValue(identityMaterialName, New StringValue(materialResult.IfcMaterial))

            If materialResult.HasThickness Then

            End If

            ' The absolute and intensity properties are written only when the workbook cell parsed
            ' as a number. A group without them is later given 0% by SetResultPercentages and
            ' labelled No Value by SetResultClusters.
            If materialResult.HasAbsolute Then
                resultGroup.GroupProperties.TrySetValue(identityAbsolute, New DoubleValue(materialResult.Absolute))
            End If

            If materialResult.HasByVolume Then
                resultGroup.GroupProperties.TrySetValue(identityIntensity, New DoubleValue(materialResult.ByVolume))
            End If

            resultGroup.GroupProperties.TrySetValue(identityFullName, New StringValue(materialResult.FullName))
            resultGroup.GroupProperties.TrySetValue(identityEPDNumber, New StringValue(materialResult.EPDNumber))

            ' Save the DETAILS IDs of the rows
            If Not String.IsNullOrWhiteSpace(materialResult.Details) Then
                ' A row matched by several results keeps the DETAILS value of the first one.
                For Each r As Row In rowCollection
                    If Not _matIdDic.ContainsKey(r) Then
                        _matIdDic.Add(r, materialResult.Details)
                    End If
                Next
            End If

            ' Let's add this group under the identified class(here people are categorizing their own categories)
            Dim resultGroupView As RowGroupView = Me.InScopeGroups.Add(resultGroup)
            ' The group view must also join FilteredInGroups, because every results helper reads
            ' groups from there.
            Me.FilteredInGroups.Add(resultGroupView)

        Next

        ' The Ignored check uses the material table of the active model view, not this instance's,
        ' and is skipped when that table is absent.
        Dim mtv As TableView = _modelPlayer.ActiveModelView.ModelView.InScopeTables("SELTATOR:MAT")

        'IF CAN BE FOUND FROM THE TABLEVIEW THEN SET FILTERED IN
        If mtv IsNot Nothing Then
            ' Rows of the material table that no result matched are collected for the Ignored
            ' group.
            For Each rowView As RowView In mtv.InScopeRows
                If Not rowCollectionImported.Contains(rowView.ModelRow) Then
                    rowCollectionIgnore.Add(rowView.ModelRow)
                End If
            Next
        End If


        If rowCollectionIgnore.Count > 0 Then

            ' Ignored is the name that VisualizeEnumeration and TrySelectObjectsBasedOnSuccess
            ' test for.
            Dim ignoredGroup As RowGroupBase = _model.Groups.Add("Ignored", RowGroupType.Manual, resultClassification)

            DirectCast(ignoredGroup, ManualRowGroup).SetRows(rowCollectionIgnore)

            ignoredGroup.GroupProperties.TrySetValue(identityBelongsTo, New StringValue("No Value"))
            ignoredGroup.GroupProperties.TrySetValue(identityMaterialName, New StringValue("No Value"))

            ' Let's add this group under the identified class(here people are categorizing their own categories)
            Dim ignoredGroupView As RowGroupView = Me.InScopeGroups.Add(ignoredGroup)
            Me.FilteredInGroups.Add(ignoredGroupView)

        End If

        ' Order matters here. Percentages are computed from the absolute values and clusters from
        ' the intensity values written above, and both need the new groups to be in
        ' FilteredInGroups already.
        SetResultPercentages(ModelView, identityAbsolute, identityImpactPercentage)

        SetResultClusters(ModelView, identityIntensity, identityIntensityCluster, False)


        Me.ResumeEvents(True)

    End Sub


    ''' <summary>
    ''' Empty cells give an empty string, never Nothing.
    ''' </summary>
    Private Function GetExcelString(cell As WorksheetCell) As String

        If cell.Value Is Nothing Then
            Return String.Empty
        Else
            Return cell.Value.ToString
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing for an empty cell, or for text that Double.TryParse rejects under the
    ''' current culture.
    ''' </summary>
    Private Function GetExcelDouble(cell As WorksheetCell) As Double?
        Dim val As Double

        If cell.Value Is Nothing Then
            Return Nothing
        End If

        If Double.TryParse(cell.Value.ToString, val) Then
            Return val
        Else
            Return Nothing
        End If


    End Function

#End Region

#Region "IWithRibbonTabs"

    ''' <summary>
    ''' Builds two tabs. The prepare tab holds undo, redo, quantity-source options, calculate, help
    ''' and a ghost toggle. The results tab holds result buttons that start disabled, ghosting,
    ''' show-all, reset colors, the material-details button, the login controls and, when the
    ''' settings allow manual loading, a Load Results button. It also recreates the Shared login
    ''' boxes and stores the result buttons in fields for EnableResultButtons.
    ''' </summary>
    Public Function GetRibbonTabs() As List(Of RibbonTab) Implements IWithRibbonTabs.GetRibbonTabs

        Dim tabs As New List(Of RibbonTab)

        Dim button As RibbonButton
        Dim group As RibbonGroup
        Dim buttonMenuItem As RibbonMenuItem
        Dim buttonMenuItemCompare1, buttonMenuItemCompare2, buttonMenuItemCompare3, buttonMenuItemCompare4 As RibbonMenuItem
        Dim buttonMenuItemSelect1, buttonMenuItemSelect2, buttonMenuItemSelect3, buttonMenuItemSelect4 As RibbonMenuItem
        Dim buttonMenuItemStatus1, buttonMenuItemStatus2 As RibbonMenuItem


        ' The tab key SELTADEX_PREPARE is the one RibbonTabClick uses to open the default
        ' workspace.
        Dim tab = New RibbonTab("SELTADEX_PREPARE", "\\Edit Model and Calculate LCA")
        tabs.Add(tab)


        group = New RibbonGroup("PUBLISH", "SeltaDex® BIM Tool - Edit Model and Calculate LCA")
        tab.Groups.Add(group)

        button = CreateUndoButton()
        group.Tools.Add(button)

        button = CreateRedoButton()
        group.Tools.Add(button)

        _qtyOptions = New RibbonOptionSet("QTY_SETTINGS", "QTY_DC")
        _qtyOptions.Options.Add(New RibbonOption("QTY_DC", "Calculate quantity from geometry (recommended)"))
        _qtyOptions.Options.Add(New RibbonOption("QTY_IFC", "Use quantity from IFC (warning: advanced users only)"))
        _qtyOptions.BeginGroup = True
        group.Tools.Add(_qtyOptions)

        button = New RibbonButton("PUBLISH_360OPTIMI", "Calculate in SeltaDex®", RibbonButtonSize.Large, False, My.Resources.small_64)
        button.BeginGroup = True
        button.ToolTipText = "\\Get accurate, standards-compliant life-cycle assessment done in just one click."
        group.Tools.Add(button)

        button = New RibbonButton("GOTO_360OPTIMI", "Help", RibbonButtonSize.Large, False, My.Resources.Question_32)
        button.ToolTipText = "\Help\Surf to www.product-site.example website to learn more and get support."
        group.Tools.Add(button)

        _ghostToggleButtonCalculation = New RibbonToggleButton("GHOSTOBJECTS1", "Opaque All", "Ghost All", RibbonButtonSize.Large, My.Resources.ghost_with_eyes_32x32, My.Resources.ghost_with_eyes_32x32, False)
        _ghostToggleButtonCalculation.BeginGroup = True
        _ghostToggleButtonCalculation.ToolTipText = "\Ghost\Ghost or make opaque all objects."
        group.Tools.Add(_ghostToggleButtonCalculation)


        ' The tab key SELTADEX_RESULTS opens the other workspace in RibbonTabClick.
        tab = New RibbonTab("SELTADEX_RESULTS", "Visualize LCA results in 3D")
        tabs.Add(tab)

        group = New RibbonGroup("RESULTS", "SeltaDex® BIM Tool - Visualize LCA results in 3D")
        tab.Groups.Add(group)


        ' The settings are read here only to decide whether the Load Results button is added at
        ' the end.
        Dim settings = New OneClickSettings

        If Not TryLoadSeltaDexSettingsFromFile(settings) Then
            _importManually = False
        Else
            _importManually = settings.loadManually
        End If


        ' Disabled until EnableResultButtons(True) runs after an import or a successful login.
        ' Clicking it runs the upload-and-download path, which sends only when logged in.
        _buttonPublishResults = New RibbonButton("PUBLISH_360OPTIMI_RESULTS", "Visualise results in 3D", RibbonButtonSize.Large, False, My.Resources._3d_icon)
        _buttonPublishResults.ToolTipText = "\\Export calculation data and import SeltaDex® results automatically for visualization"
        _buttonPublishResults.Enabled = False
        group.Tools.Add(_buttonPublishResults)


        _buttonVisualize = New RibbonButton("VISUALIZE", "Show by", RibbonButtonSize.Large, False, My.Resources.visualize_smooth_32x32)
        _buttonVisualize.ToolTipText = "\Visualize\Visualize calculation results"
        _buttonVisualize.Enabled = False
        buttonMenuItem = New RibbonMenuItem("VISUALIZE_ABSOLUTE", "Highest Carbon Emitters", False)
        buttonMenuItem.ToolTipText = "\Highest Carbon Emitters\Colorize objects based on Highest Impact values."
        buttonMenuItem.Enabled = True
        _buttonVisualize.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("VISUALIZE_INTENSITY", "Highest Carbon Intensity", False)
        buttonMenuItem.ToolTipText = "\Highest Carbon Intensity\Colorize objects based on by Impact Intensity values."
        buttonMenuItem.Enabled = True
        _buttonVisualize.MenuItems.Add(buttonMenuItem)
        buttonMenuItem = New RibbonMenuItem("VISUALIZE_STATUS", "Carbon Calculation Status", False)
        buttonMenuItem.ToolTipText = "\Carbon Calculation Status\Colorize objects based on Status values."
        buttonMenuItem.Enabled = True
        _buttonVisualize.MenuItems.Add(buttonMenuItem)
        group.Tools.Add(_buttonVisualize)


        _buttonSelectImpact = New RibbonButton("SELECTIMPACT", "Show By Carbon Impact", RibbonButtonSize.Large, False, My.Resources.select_impact_icon)
        _buttonSelectImpact.ToolTipText = "\Show By Carbon Impact\Select objects based on calculation results."
        _buttonSelectImpact.Enabled = False
        ' In RibbonToolClick, these menu keys select by impact percentage at shares 0.33, 0.5 and
        ' 0.8 from the top, and at 0.8 from the bottom for the last item.
        buttonMenuItemCompare1 = New RibbonMenuItem("SELECTIMPACT_HIGHEST", "First Third", False)
        buttonMenuItemCompare1.ToolTipText = "\First Third\Show objects with highest impact upto 33% of total impact."
        buttonMenuItemCompare1.Enabled = True
        _buttonSelectImpact.MenuItems.Add(buttonMenuItemCompare1)
        buttonMenuItemCompare2 = New RibbonMenuItem("SELECTIMPACT_2", "First Half", False)
        buttonMenuItemCompare2.ToolTipText = "\First Half\Show objects with highest impact upto 50% of the total impact."
        buttonMenuItemCompare2.Enabled = True
        _buttonSelectImpact.MenuItems.Add(buttonMenuItemCompare2)
        buttonMenuItemCompare3 = New RibbonMenuItem("SELECTIMPACT_3", "80% of Total", False)
        buttonMenuItemCompare3.ToolTipText = "\80% of Total\Show objects with highest impact upto 80% of total impact."
        buttonMenuItemCompare3.Enabled = True
        _buttonSelectImpact.MenuItems.Add(buttonMenuItemCompare3)
        buttonMenuItemCompare4 = New RibbonMenuItem("SELECTIMPACT_LOWEST", "Last 20% of Project Emissions", False)
        buttonMenuItemCompare4.ToolTipText = "\Last 20% of Project Emissions\Show objects with the lowest impact upto 20% of total impact."
        buttonMenuItemCompare4.Enabled = True
        _buttonSelectImpact.MenuItems.Add(buttonMenuItemCompare4)
        group.Tools.Add(_buttonSelectImpact)

        _buttonSelectIntensity = New RibbonButton("SELECTINTENSITY", "Show By Carbon Intensity", RibbonButtonSize.Large, False, My.Resources.select_intensity_icon)
        _buttonSelectIntensity.ToolTipText = "\Show By Carbon Intensity\Select objects based on calculation results."
        _buttonSelectIntensity.Enabled = False
        ' The menu captions reuse the cluster-label constants that the SELECTINTENSITY handlers
        ' match.
        buttonMenuItemSelect1 = New RibbonMenuItem("SELECTINTENSITY_HIGHEST", STR_Highest, False)
        buttonMenuItemSelect1.ToolTipText = "\Highest Impact\Select objects with highest impact."
        buttonMenuItemSelect1.Enabled = True
        _buttonSelectIntensity.MenuItems.Add(buttonMenuItemSelect1)
        buttonMenuItemSelect2 = New RibbonMenuItem("SELECTINTENSITY_2", STR_2NdHighest, False)
        buttonMenuItemSelect2.ToolTipText = "\2nd Highest Impact\Select objects with second highest impact."
        buttonMenuItemSelect2.Enabled = True
        _buttonSelectIntensity.MenuItems.Add(buttonMenuItemSelect2)
        buttonMenuItemSelect3 = New RibbonMenuItem("SELECTINTENSITY_3", STR_3RdHighest, False)
        buttonMenuItemSelect3.ToolTipText = "\3rd Highest Impact\Select objects with third highest impact."
        buttonMenuItemSelect3.Enabled = True
        _buttonSelectIntensity.MenuItems.Add(buttonMenuItemSelect3)
        buttonMenuItemSelect4 = New RibbonMenuItem("SELECTINTENSITY_LOWEST", STR_Lowest, False)
        buttonMenuItemSelect4.ToolTipText = "\Lowest Impact\Select objects with third lowest impact."
        buttonMenuItemSelect4.Enabled = True
        _buttonSelectIntensity.MenuItems.Add(buttonMenuItemSelect4)
        group.Tools.Add(_buttonSelectIntensity)

        _buttonSelectStatus = New RibbonButton("SELECTSTATUS", "Show By Carbon Calculation Status", RibbonButtonSize.Large, False, My.Resources.select_status_32x32)
        _buttonSelectStatus.ToolTipText = "\Show By Carbon Calculation Status\Select objects with different status"
        _buttonSelectStatus.Enabled = False
        ' Only Success and Ignored are offered here. RibbonToolClick handles both through
        ' TrySelectObjectsBasedOnSuccess.
        buttonMenuItemStatus1 = New RibbonMenuItem("SELECTSTATUS_SUCCESS", "Calculated", False)
        buttonMenuItemStatus1.ToolTipText = "\Success\Select objects with Success status."
        buttonMenuItemStatus1.Enabled = True
        _buttonSelectStatus.MenuItems.Add(buttonMenuItemStatus1)
        buttonMenuItemStatus2 = New RibbonMenuItem("SELECTSTATUS_IGNORED", "Not Calculated", False)
        buttonMenuItemStatus2.ToolTipText = "\Ignored\Select objects with Ignored status."
        buttonMenuItemStatus2.Enabled = True
        _buttonSelectStatus.MenuItems.Add(buttonMenuItemStatus2)
        group.Tools.Add(_buttonSelectStatus)

        ' Created with captions in the reverse order of CreateRibbonGroups and a False last
        ' argument. RibbonToolClick ghosts everything when IsOn is True.
        _ghostToggleButton = New RibbonToggleButton("GHOSTOBJECTS", "Opaque All", "Ghost All", RibbonButtonSize.Large, My.Resources.ghost_with_eyes_32x32, My.Resources.ghost_with_eyes_32x32, False)
        _ghostToggleButton.ToolTipText = "\Ghost\Ghost or make opaque all objects."
        _ghostToggleButton.BeginGroup = True
        group.Tools.Add(_ghostToggleButton)

        button = New RibbonButton("SHOWALL", "Show All", RibbonButtonSize.Large, False, My.Resources.visualize_smooth_32x32)
        button.ToolTipText = "\Show All\Show all the object in 3D."
        group.Tools.Add(button)

        button = New RibbonButton("RESETCOLORS", "Reset Colors", RibbonButtonSize.Large, False, My.Resources.Reset_colors_smooth_32x32)
        button.ToolTipText = "\Reset Colors\Reset Colors to original."
        group.Tools.Add(button)

        ' Enabled together with the other result buttons. It opens FormMaterialBrowser through the
        ' BROWSEMATERIAL key.
        _buttonMaterialDetails = New RibbonButton("BROWSEMATERIAL", "Show Material Details", RibbonButtonSize.Large, False, My.Resources.details_icon)
        _buttonMaterialDetails.ToolTipText = "\\Shows selected material details in pop-up browser."
        _buttonMaterialDetails.BeginGroup = True
        _buttonMaterialDetails.Enabled = False
        group.Tools.Add(_buttonMaterialDetails)


        _usernameInput = New RibbonTextBox("Login_User", "Username    ")
        _usernameInput.BeginGroup = True
        _usernameInput.ToolTipText = "\\Your username for the SeltaDex."
        _usernameInput.InitialWidth = 300
        ' Prefills the saved username. Without one, the box shows a prompt text, and TryLogin
        ' sends that text if the user does not replace it.
        If Not String.IsNullOrEmpty(_username) Then
            _usernameInput.Text = _username
        Else
            _usernameInput.Text = "Login to SeltaDex for visualization"
        End If

        group.Tools.Add(_usernameInput)

        _passwordInput = New RibbonTextBox("Login_Pwd", "Password    ")
        _passwordInput.ToolTipText = "\\Your password for the SeltaDex."
        _passwordInput.PasswordChar = ChrW(9679)
        _passwordInput.InitialWidth = 300
        If Not String.IsNullOrEmpty(_password) Then
            _passwordInput.Text = _password
        End If


        group.Tools.Add(_passwordInput)
        _showPasswordChars = New RibbonCheckBox("Login_ShowPwd", "Show password")
        group.Tools.Add(_showPasswordChars)

        ' Its key, LOGIN, is handled by TryLogin.
        _buttonLogin = New RibbonButton("LOGIN", "Login", RibbonButtonSize.Large, False, My.Resources.login_icon)
        _buttonLogin.ToolTipText = "\\Login to SeltaDex® for visualization"
        group.Tools.Add(_buttonLogin)

        If _importManually Then

            button = New RibbonButton("IMPORTRESULTS", "Load Results", RibbonButtonSize.Large, False, My.Resources.excel_export)
            button.ToolTipText = "\\Import SeltaDex® results from an Excel file"
            button.BeginGroup = True
            group.Tools.Add(button)

        End If

        Return tabs

    End Function

    ''' <summary>
    ''' Switching tabs opens the matching workspace, but only when a workspace is open and it is not
    ''' already the target, so repeated clicks change nothing.
    ''' </summary>
    Public Sub RibbonTabClick(key As String) Implements IWithRibbonTabs.RibbonTabClick

        Dim workspaceGuid As Guid

        Select Case key

            Case "SELTADEX_PREPARE"
                ' Maybe do not allow if current workspace is not not 3D workspace
                ' Changes to results workspace
                workspaceGuid = New Guid("106A6891-160F-4BBE-BE49-FDAD083BE543")

                If Broker.Frame.Workspace.WorkspaceIsOpen AndAlso Not Broker.Frame.Workspace.WorkspaceGuid = workspaceGuid Then
                    _modelPlayer.OpenWorkspace(workspaceGuid)
                End If


            Case "SELTADEX_RESULTS"


                ' Changes to Visualize light workspace
                workspaceGuid = New Guid("0C694993-B88E-479F-B302-2595875EE4FD")


                If Broker.Frame.Workspace.WorkspaceIsOpen AndAlso Not Broker.Frame.Workspace.WorkspaceGuid = workspaceGuid Then
                    _modelPlayer.OpenWorkspace(workspaceGuid)
                End If


        End Select

    End Sub


    ''' <summary>
    ''' Handles tool keys from the tabs built in GetRibbonTabs. Unlike HandleRibbonToolClick, it
    ''' returns nothing. Several keys first recolor and then select: impact keys color by
    ''' IMPACTPERCENTAGE and select by cumulative share, intensity keys color by BYVOLUME and select
    ''' by cluster label, and status keys color by the Ignored split and select by it.
    ''' </summary>
    Public Sub RibbonToolClick(tabKey As String, toolKey As String) Implements IWithRibbonTabs.RibbonToolClick


        Select Case toolKey

            ' Applies the template file from a fixed installation path to the active model view.
            Case "CALCULATE"
                ' Use Add-on Template to import new LCA-properties

                TemplateEngine.ApplyTemplateFromFile(_modelPlayer.ActiveModelView.ModelView, "C:\Program Files\Datacubist\simplebim 6\Add-on Templates\SeltaDex\SeltaDex.xlsx")

            Case "PUBLISH_EXCEL"
                ExportToExcel()

            Case "PUBLISH_360OPTIMI"
                TryUploadToWebService()

            Case "GOTO_360OPTIMI"
                GotoToWebSite()

            Case "QTY_IFC"
                _publishIfcQuantities = True

            Case "QTY_DC"
                _publishIfcQuantities = False


            ' Here the highest-emitters view colors by the impact percentage derived during
            ' import, not by the raw absolute value used in HandleRibbonToolClick.
            Case "VISUALIZE_ABSOLUTE"

                Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
                ShowAllObjects()
                VisualizeResults(Me, identityImpactPercentage, True)

            Case "VISUALIZE_INTENSITY"

                Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
                ShowAllObjects()
                VisualizeResults(Me, identityIntensity, False)

            Case "VISUALIZE_STATUS"

                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                ShowAllObjects()
                VisualizeEnumeration(Me, identityStatus)

            Case "IMPORTRESULTS"

                ImportResultsFromExcel()


            Case "PUBLISH_360OPTIMI_RESULTS"

                ' Passing login False lets the download method decide its own progress display.
                TryUploadToAndDownloadFromWebService(False, False)

            Case "LOGIN"

                TryLogin()

            Case "RESETCOLORS"

                ResetAppearances(Me)

            Case "GHOSTOBJECTS"

                If _ghostToggleButton IsNot Nothing Then
                    If _ghostToggleButton.IsOn = False Then
                        _modelPlayer.SendMessage("GHOST_CLEAR")
                    Else
                        ' GHOST! all objecs!
                        _modelPlayer.SendMessage("GHOST_ALL")
                    End If
                End If

            Case "GHOSTOBJECTS1"

                If _ghostToggleButtonCalculation IsNot Nothing Then
                    If _ghostToggleButtonCalculation.IsOn = False Then
                        _modelPlayer.SendMessage("GHOST_CLEAR")
                    Else
                        ' GHOST! all objecs!
                        _modelPlayer.SendMessage("GHOST_ALL")
                    End If
                End If

            Case "SHOWALL"

                _modelPlayer.SendMessage("ISOLATE_CLEAR")

            Case "SELECTIMPACT_HIGHEST"

                Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
                VisualizeResults(Me, identityImpactPercentage, True)

                TrySelectObjectsFromGroup(identityImpactPercentage, 0.33, True)


            Case "SELECTIMPACT_2"

                Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
                VisualizeResults(Me, identityImpactPercentage, True)

                TrySelectObjectsFromGroup(identityImpactPercentage, 0.5, True)

            Case "SELECTIMPACT_3"

                Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
                VisualizeResults(Me, identityImpactPercentage, True)

                TrySelectObjectsFromGroup(identityImpactPercentage, 0.8, True)


            Case "SELECTIMPACT_LOWEST"

                Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
                VisualizeResults(Me, identityImpactPercentage, True)

                ' 0.8 with fromTop False selects the buckets that come after the one pushing the
                ' running share past 80%, which are the lowest values.
                TrySelectObjectsFromGroup(identityImpactPercentage, 0.8, False)


            Case "SELECTINTENSITY_HIGHEST"

                Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
                VisualizeResults(Me, identityIntensity, False)

                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_Highest)

            Case "SELECTINTENSITY_2"

                Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
                VisualizeResults(Me, identityIntensity, False)

                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_2NdHighest)

            Case "SELECTINTENSITY_3"

                Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
                VisualizeResults(Me, identityIntensity, False)

                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_3RdHighest)

            Case "SELECTINTENSITY_LOWEST"

                Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
                VisualizeResults(Me, identityIntensity, False)

                Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
                TrySelectObjectsFromGroup(identityIntensityCluster, STR_Lowest)

            Case "SELECTSTATUS_SUCCESS"

                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                VisualizeEnumeration(Me, identityStatus)

                TrySelectObjectsBasedOnSuccess(True)

            Case "SELECTSTATUS_IGNORED"

                Dim identityStatus As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:STATUS")
                VisualizeEnumeration(Me, identityStatus)

                TrySelectObjectsBasedOnSuccess(False)

            Case "BROWSEMATERIAL"
                ' If the browser is already showing - do nothing!
                If _materialBrowser Is Nothing Then
                    ' The base URL is read once and then reused. If the settings fail or lack a
                    ' Material URL, nothing opens, and a later click tries again.
                    If String.IsNullOrWhiteSpace(_materialBaseUrl) Then
                        Dim settings = New OneClickSettings

                        If TryLoadSeltaDexSettingsFromFile(settings) AndAlso Not String.IsNullOrWhiteSpace(settings.materialDetailsUrl) Then
                            _materialBaseUrl = settings.materialDetailsUrl
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(_materialBaseUrl) Then
                        Dim authentication As String = String.Empty
                        ' Without a login, the browser gets an empty token.
                        If _loginResults IsNot Nothing Then
                            authentication = _loginResults.access_token
                        End If

                        _materialBrowser = New FormMaterialBrowser(_modelPlayer, _materialBaseUrl, authentication, _matIdDic)
                        _materialBrowser.Show(Broker.Frame)

                        ' Seeds the new browser with the current selection. Later selection
                        ' changes are not forwarded from here.
                        If _modelPlayer.RowViewSelection IsNot Nothing AndAlso _modelPlayer.RowViewSelection.Count > 0 Then
                            _materialBrowser.SetRowSelection(New RowViewCollection(_modelPlayer.RowViewSelection))
                        End If
                    End If
                End If
        End Select


    End Sub

    ''' <summary>
    ''' Unmasks the password box while the checkbox is ticked. Both controls are Shared fields, so
    ''' this handler is Shared too.
    ''' </summary>
    Private Shared Sub _showPasswordChars_CheckedChanged(sender As RibbonCheckBox, e As EventArgs) Handles _showPasswordChars.CheckedChanged

        _passwordInput.MaskText = Not _showPasswordChars.Checked

    End Sub

    ''' <summary>
    ''' Ensures that result storage exists. It adds the group-category classification, finds or adds
    ''' SELTATOR:CLASSIFICATION:RESULTS under it, and, if the model has no group category for that
    ''' classification yet, adds one with eight property columns aggregated by Max. The category is
    ''' added only when the BELONGS_TO_CLASS identity exists in the cube; otherwise it stays absent
    ''' and a later call tries again. Returns the results classification.
    ''' </summary>
    Private Function GetOrAddResultsClassification() As ClassificationBase

        Dim resultClassification As ClassificationBase = Nothing
        Dim subCategory As RowGroupCategory = Nothing
        Dim groupCategoryClassification As ClassificationBase


        ' Called every time, so the parent classification exists before the results classification
        ' is added beneath it.
        groupCategoryClassification = DC.Classifications.AddGroupCategoryClassification(_model)

        If Not _model.Cube.Classifications.TryGetValue("SELTATOR:CLASSIFICATION:RESULTS", resultClassification) Then
            resultClassification = DirectCast(_model.Cube.Classifications.Add("SELTATOR:CLASSIFICATION:RESULTS", "SeltaDex® Results", "This category contains groups with SeltaDex® results", DC.Identities.GetDatacubistIdenitificationSource(_model.Cube), groupCategoryClassification), ClassificationBase)
        End If

        Dim identityBelongsTo As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:BELONGS_TO_CLASS")
        Dim identityMaterialName As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:MATERIAL_NAME")
        Dim identityFullName As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:FULL_NAME_SELTADEX")
        Dim identityAbsolute As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:ABSOLUTE")
        Dim identityIntensity As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:BYVOLUME")
        Dim identityImpactPercentage As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:IMPACTPERCENTAGE")
        Dim identityIntensityCluster As IdentityBase = ModelView.Cube.Identities("SELTATOR:RESULTS:INTENSITYCLUSTER")
        Dim identityEPDNumber As IdentityBase = ModelView.Cube.Identities("SELTATOR:MAT:EPDNUMBER")

        'Add a subCategoryClassification called SELTATOR:CLASSIFICATION:RESULTS to the GroupCategories of the Model (_model)
        'If the same subCategoryClassification and groupCategory does not yet exist for the model, create  and set group as resultgroup

        If Not _model.GroupCategories.TryGetCategory(resultClassification, subCategory) Then

            If identityBelongsTo IsNot Nothing Then
                subCategory = _model.GroupCategories.Add(resultClassification)

                ' initial new property set with columns
                subCategory.Properties.Add(identityBelongsTo, ColumnType.StringColumn, AggregationType.Max)
                subCategory.Properties.Add(identityMaterialName, ColumnType.StringColumn, AggregationType.Max)
                subCategory.Properties.Add(identityAbsolute, ColumnType.DoubleColumn, AggregationType.Max)
                subCategory.Properties.Add(identityImpactPercentage, ColumnType.DoubleColumn, AggregationType.Max)
                subCategory.Properties.Add(identityIntensity, ColumnType.DoubleColumn, AggregationType.Max)
                subCategory.Properties.Add(identityIntensityCluster, ColumnType.StringColumn, AggregationType.Max)
                subCategory.Properties.Add(identityFullName, ColumnType.StringColumn, AggregationType.Max)
                subCategory.Properties.Add(identityEPDNumber, ColumnType.StringColumn, AggregationType.Max)
            End If
        End If

        Return resultClassification
    End Function

    ''' <summary>
    ''' Clearing the field lets the next BROWSEMATERIAL click open a new browser.
    ''' </summary>
    Private Sub _materialBrowser_Closed(sender As Object, e As EventArgs) Handles _materialBrowser.Closed

        _materialBrowser = Nothing

    End Sub

#End Region


End Class
