' Stand-in for the host's developer API: module interfaces, configuration, the application
' services (units, progress, reporting), units, settings and the DC and IFC4 libraries.
' Only the members that the add-on calls, with plain in-memory behaviour.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.Units

Namespace Datacubist.simplebim.Developer.Core

    ''' <summary>
    ''' Declares the module interfaces and module configuration, a four-part version that compares
    ''' through System.Version, and host services that write errors, debug messages and progress to
    ''' the console. Unit conversion multiplies by the source unit's factor to metres and divides by
    ''' the target's, where that factor is 0.001 or 1 raised to the unit type's position plus one: 2
    ''' m² to mm² gives 2 × 1 / 0.000001 = 2,000,000. A settings node writes to disk only after Open
    ''' or Create has given it a file path. From then on, each SetOrAddValue rewrites the whole
    ''' file, and values marked for machine encryption are protected with local-machine data
    ''' protection. The classification helpers add a key to the cube's classifications when it is
    ''' missing, and otherwise return the one already there.
    ''' </summary>
    Public Interface IIdentifiableModule
        ReadOnly Property Guid As Guid
    End Interface

    Public Interface INamedModule
        ReadOnly Property Name As String
    End Interface

    Public Interface IDescribedModule
        ReadOnly Property Description As String
    End Interface

    Public Interface ISmallImageModule
        ReadOnly Property Image As Bitmap
    End Interface

    Public Interface IEnabledModule
        ReadOnly Property Enabled As Boolean
    End Interface

    Public Interface IModule
        Inherits IIdentifiableModule, INamedModule, IDescribedModule, ISmallImageModule, IEnabledModule
    End Interface

    Public Interface Guided
        ReadOnly Property Guid As Guid
    End Interface

    Public Interface Named
        ReadOnly Property Name As String
        ReadOnly Property OldNames As ObjectModel.ReadOnlyCollection(Of String)
    End Interface

    Public Interface IDescribed
        ReadOnly Property Description As String
    End Interface

    Public Interface IImaged
        ReadOnly Property Image As Bitmap
    End Interface

    Public Interface IEnabled
        ReadOnly Property Enabled As Boolean
    End Interface

    Public Interface IWithModuleConfiguration
        ReadOnly Property Configuration As ModuleConfiguration
    End Interface

    ''' <summary>Key and value pairs; a key added alone has an empty value.</summary>
    Public Class ModuleConfiguration
        Inherits Dictionary(Of String, String)

        Public Overloads Sub Add(key As String)
            Me(key) = String.Empty
        End Sub

        Public Overloads Sub Add(key As String, value As String)
            Me(key) = value
        End Sub
    End Class

    Public Class Version
        Public Sub New(version As System.Version)
            Me.New(version.Major, version.Minor, Math.Max(version.Build, 0), Math.Max(version.Revision, 0))
        End Sub

        Public Sub New(major As Integer, minor As Integer, build As Integer, revision As Integer)
            Me.Major = major
            Me.Minor = minor
            Me.Build = build
            Me.Revision = revision
        End Sub

        Public ReadOnly Property Major As Integer
        Public ReadOnly Property Minor As Integer
        Public ReadOnly Property Build As Integer
        Public ReadOnly Property Revision As Integer

        Public Overrides Function ToString() As String
            Return $"{Major}.{Minor}.{Build}.{Revision}"
        End Function

        Private Function AsSystemVersion() As System.Version
            Return New System.Version(Major, Minor, Build, Revision)
        End Function

        Public Shared Operator >(a As Version, b As Version) As Boolean
            Return a.AsSystemVersion() > b.AsSystemVersion()
        End Operator

        Public Shared Operator <(a As Version, b As Version) As Boolean
            Return a.AsSystemVersion() < b.AsSystemVersion()
        End Operator
    End Class

    ''' <summary>The running host: its version, its reports and its progress bar, written to the console.</summary>
    Public NotInheritable Class Application

        Public Shared ReadOnly Property Version As Global.Datacubist.simplebim.Developer.Core.Version
            Get
                Return New Global.Datacubist.simplebim.Developer.Core.Version(Reflection.Assembly.GetEntryAssembly().GetName().Version)
            End Get
        End Property

        Public Shared Sub ReportError(message As String)
            Console.WriteLine($"Error: {message}")
        End Sub

        Public Shared Sub ReportDebug(message As String)
            Console.WriteLine($"Debug: {message}")
        End Sub

        Public NotInheritable Class UnitUtility

            Public Shared Function ConvertMeasureValue(value As Double, fromUnit As UnitDefinitionBase, toUnit As UnitDefinitionBase) As Double
                Return value * fromUnit.FactorToMetres / toUnit.FactorToMetres
            End Function

            Public Shared Function GetRoundedValue(value As Double, unit As UnitDefinitionBase) As Double
                Return Math.Round(value, unit.Decimals)
            End Function

            Public Shared Function MeasureValueString(value As Double, unit As UnitDefinitionBase) As String
                Return $"{GetRoundedValue(value, unit)} {unit.UnitSymbol}"
            End Function
        End Class

        Public NotInheritable Class Progress
            Private Shared _info As String

            Public Shared ReadOnly Property IsRunning As Boolean
            Public Shared ReadOnly Property CurrentPosition As Integer

            Public Shared Property Info As String
                Get
                    Return _info
                End Get
                Set(value As String)
                    If value <> _info Then Console.WriteLine($"Progress: {value}")
                    _info = value
                End Set
            End Property

            Public Shared Sub Start(title As String, maximum As Integer)
                _IsRunning = True
                _CurrentPosition = 0
                _info = Nothing
                Console.WriteLine($"Progress: {title}")
            End Sub

            Public Shared Sub Forward(steps As Integer)
                _CurrentPosition += steps
            End Sub

            Public Shared Sub Done()
                _IsRunning = False
                Console.WriteLine("Progress: done")
            End Sub
        End Class
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.Units

    Public Enum DimensionalUnitName
        Meter
        Millimeter
    End Enum

    Public Enum UnitType
        Length
        Area
        Volume
    End Enum

    Public MustInherit Class UnitDefinitionBase
        Protected Sub New(name As DimensionalUnitName, type As UnitType)
            Me.Name = name
            UnitType = type
        End Sub

        Public ReadOnly Property Name As DimensionalUnitName
        Public ReadOnly Property UnitType As UnitType

        Public ReadOnly Property UnitSymbol As String
            Get
                Return If(Name = DimensionalUnitName.Millimeter, "mm", "m") & {"", "²", "³"}(UnitType)
            End Get
        End Property

        ''' <summary>How many metres, square metres or cubic metres one unit is.</summary>
        Friend ReadOnly Property FactorToMetres As Double
            Get
                Return If(Name = DimensionalUnitName.Millimeter, 0.001, 1.0) ^ (UnitType + 1)
            End Get
        End Property

        ''' <summary>Millimetres are shown whole, metres to the millimetre.</summary>
        Friend ReadOnly Property Decimals As Integer
            Get
                Return If(Name = DimensionalUnitName.Millimeter, 0, 3)
            End Get
        End Property
    End Class

    Public Class LengthUnit
        Inherits UnitDefinitionBase
        Public Sub New(name As DimensionalUnitName)
            MyBase.New(name, UnitType.Length)
        End Sub
    End Class

    Public Class AreaUnit
        Inherits UnitDefinitionBase
        Public Sub New(name As DimensionalUnitName)
            MyBase.New(name, UnitType.Area)
        End Sub
    End Class

    Public Class VolumeUnit
        Inherits UnitDefinitionBase
        Public Sub New(name As DimensionalUnitName)
            MyBase.New(name, UnitType.Volume)
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.Settings

    Public Enum EncryptionType
        None
        Machine
    End Enum

    ''' <summary>
    ''' Named values and child nodes. A node read from a file writes itself back on every change;
    ''' a value stored with machine encryption is kept protected in the file.
    ''' </summary>
    Public Class SettingsNode
        Private ReadOnly _values As New Dictionary(Of String, String)
        Private ReadOnly _encrypted As New HashSet(Of String)
        Private ReadOnly _nodes As New Dictionary(Of String, SettingsNode)
        Private _filePath As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Sub SetOrAddValue(key As String, value As Object, Optional encryption As EncryptionType = EncryptionType.None)
            _values(key) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            If encryption = EncryptionType.Machine Then _encrypted.Add(key) Else _encrypted.Remove(key)
            If _filePath IsNot Nothing Then Save()
        End Sub

        Public Function GetStringValue(key As String, defaultValue As String) As StringValue
            Dim value As String = Nothing
            Return New StringValue(If(_values.TryGetValue(key, value), value, defaultValue))
        End Function

        Public Function GetOrAddNode(name As String) As SettingsNode
            Dim node As SettingsNode = Nothing
            If Not _nodes.TryGetValue(name, node) Then
                node = New SettingsNode(name)
                _nodes.Add(name, node)
            End If
            Return node
        End Function

        ''' <summary>Lines of key, "M" for a machine-protected value or "-", and the value, tab-separated.</summary>
        Friend Sub Save()
            Dim lines As New List(Of String) From {Name}
            For Each pair In _values
                If _encrypted.Contains(pair.Key) Then
                    Dim secret = ProtectedData.Protect(Encoding.UTF8.GetBytes(pair.Value), Nothing, DataProtectionScope.LocalMachine)
                    lines.Add($"{pair.Key}{vbTab}M{vbTab}{Convert.ToBase64String(secret)}")
                Else
                    lines.Add($"{pair.Key}{vbTab}-{vbTab}{pair.Value}")
                End If
            Next
            File.WriteAllLines(_filePath, lines)
        End Sub

        Friend Shared Function Open(filePath As String) As SettingsNode
            Dim lines = File.ReadAllLines(filePath)
            Dim node As New SettingsNode(lines(0))
            For Each line In lines.Skip(1)
                Dim fields = line.Split(ControlChars.Tab)
                If fields(1) = "M" Then
                    node._values(fields(0)) = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(fields(2)), Nothing, DataProtectionScope.LocalMachine))
                    node._encrypted.Add(fields(0))
                Else
                    node._values(fields(0)) = fields(2)
                End If
            Next
            node._filePath = filePath
            Return node
        End Function

        Friend Shared Function Create(name As String, filePath As String) As SettingsNode
            Dim node As New SettingsNode(name) With {._filePath = filePath}
            node.Save()
            Return node
        End Function
    End Class

    ''' <summary>Settings kept in memory by their owner, such as a palette's.</summary>
    Public Class StandaloneSettings
        Inherits SettingsNode
        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.Libraries.DC

    Public NotInheritable Class Classifications
        Public Shared Function GetClassification(key As String, cube As Cube) As ClassificationBase
            Return cube.Classifications.Add(key, key, String.Empty, False)
        End Function

        Public Shared Function GetClassificationIdentity(key As String, model As Model) As ClassificationBase
            Return GetClassification(key, model.Cube)
        End Function

        Public Shared Function AddGroupCategoryClassification(model As Model) As ClassificationBase
            Return GetClassification("DC:GROUPCATEGORY", model.Cube)
        End Function
    End Class

    Public NotInheritable Class Identities
        ''' <summary>The cube's identity with that key, or Nothing.</summary>
        Public Shared Function GetIdentity(key As String, model As Model) As IdentityBase
            Return model.Cube.Identities(key)
        End Function

        Public Shared Function HasDatacubistIdentity(column As ColumnBase) As Boolean
            Return column.Identities.Any(Function(identity) identity.Key.StartsWith("DC:"))
        End Function

        Public Shared Function GetDatacubistIdenitificationSource(cube As Cube) As IdentificationSource
            Return New IdentificationSource("DC")
        End Function
    End Class

End Namespace

Namespace Datacubist.simplebim.Developer.Core.Libraries.IFC4

    Public NotInheritable Class Classifications
        ''' <summary>The classification key that the tables of an IFC class and its subclasses carry.</summary>
        Public Shared Function GetInheritanceHierarchyKey(ifcClass As String) As String
            Return "IFC4:" & ifcClass
        End Function
    End Class

End Namespace
