Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Editor.Core.Template

Public Class AddonSeltaDex
    Implements IDesktopAddonModule, IWithModuleConfiguration

    ' Determines the id of the add-on and has to be a unique value.
    Public ReadOnly Property Guid As Guid Implements IIdentifiableModule.Guid
        Get
            Return New Guid(Constants.ADDON_GUID)
        End Get
    End Property

    ' The name of the add-on for internal usage.
    Public ReadOnly Property Name As String Implements INamedModule.Name
        Get
            Return "SeltaDex®"
        End Get
    End Property

    ' A description of the add-on. This value will be used in the About-box.
    Public ReadOnly Property Description As String Implements IDescribedModule.Description
        Get
            Return "Powered by certified SeltaDex® software - for LEED v4, all versions of BREEAM, DGNB, HQE and more."
        End Get
    End Property

    ' Small image for the splash screen for every main screen/delayed version
    Public ReadOnly Property Image As Drawing.Bitmap Implements ISmallImageModule.Image
        Get
            Return My.Resources.small_64
        End Get
    End Property

    ' Enables or disables the add-on.
    Public ReadOnly Property Enabled As Boolean Implements IEnabledModule.Enabled
        Get
            Dim reqVersion As New Version(6, 1, 3, 2) ' Set the minimum expected version number.
            Dim curVersion As New Version(My.Application.Info.Version) ' takes the current version number.
            If reqVersion > curVersion Then
                MsgBox($"The {Name} add-on is disabled because it requires a newer simplebim version. Your version is {curVersion.ToString()} and the minimum required version is {reqVersion.ToString()}",
                       MsgBoxStyle.Exclamation,
                       "Simplebim Add-on Disabled")
                Return False
            End If

            Return True
        End Get
    End Property

    ' Contains all and only those interfaces, of which implementations in the add-on modules
    ' are intended to be instantiated as an application-level, i.e. singleton instance.
    <CLSCompliant(False)>
    Public ReadOnly Property Modules As ObjectModel.ReadOnlyCollection(Of Guid) Implements IDesktopAddonModule.Modules
        Get
            ' A new list is built on every read and handed out read-only, so the host cannot
            ' change the module set.
            Dim result As New List(Of Guid)

            ' This id is also the SIMPLEBIM3_STARTUP entry in Configuration, so both must change
            ' together.
            result.Add(New Guid("504F4F85-71E2-42BD-8FF3-52C38DF6C57B")) ' Loads some base configurations
            result.Add(New Guid("106A6891-160F-4BBE-BE49-FDAD083BE543"))
            result.Add(New Guid("9CBE7E9D-7213-4181-BB1F-6046582DFAF1")) ' commands for the ribbonmanager
            result.Add(New Guid("18B5022C-C6F2-447B-845A-CC3A4E0FBB9E")) ' Provides the required properties for reporting

            Return result.AsReadOnly
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            Dim config As New ModuleConfiguration
            ' The startup key points at the first module listed in Modules.
            config.Add("SIMPLEBIM3_STARTUP", "504F4F85-71E2-42BD-8FF3-52C38DF6C57B")
            Return config
        End Get
    End Property

    Public Sub ApplicationClose() Implements IDesktopAddonModule.ApplicationClose
    End Sub

    Public Sub ApplicationStartup() Implements IDesktopAddonModule.ApplicationStartup
        ' The desktop template for this addon can be imported with ApplicationStartupModule.
        ' Therefore, there is no need for a user prompt for user confirmation each time at startup.
        ' Please note, that this is effective for DELAYED VERSION!
        TemplateEngine.ImportTemplateSilent = True
    End Sub

End Class
