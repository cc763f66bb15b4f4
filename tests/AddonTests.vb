Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>
''' Checks the add-on's registration. It instantiates every concrete class in the add-on's assembly
''' that implements IIdentifiableModule or derives from Guided, and indexes each instance by its
''' Guid. It then asserts that the add-on lists exactly four module Guids and that each one maps to
''' such a class. Finally it checks that the SIMPLEBIM3_STARTUP configuration entry names one of
''' those Guids and that its class is a model view.
''' </summary>
Public Class AddonTests

    ''' <summary>The host loads the add-on: it creates each module class that Modules names by Guid.</summary>
    <Fact>
    Public Sub EveryModuleGuidNamesAModuleClassAndTheStartupIsTheModelView()
        Dim addon As New AddonSeltaDex
        Dim modules As New Dictionary(Of Guid, Object)
        For Each type In GetType(AddonSeltaDex).Assembly.GetTypes()
            If Not type.IsAbstract AndAlso (GetType(IIdentifiableModule).IsAssignableFrom(type) OrElse GetType(Guided).IsAssignableFrom(type)) Then
                Dim instance = Activator.CreateInstance(type)
                ' The Guid comes from IIdentifiableModule when the instance implements it,
                ' otherwise from Guided. Dictionary.Add throws if two classes share a Guid, so
                ' duplicate Guids also fail the test.
                modules.Add(If(TryCast(instance, IIdentifiableModule)?.Guid, DirectCast(instance, Guided).Guid), instance)
            End If
        Next

        Assert.Equal(4, addon.Modules.Count)
        Assert.All(addon.Modules, Sub(guid) Assert.True(modules.ContainsKey(guid), $"no module class has {guid}"))
        Dim startup As String = Nothing
        Assert.True(addon.Configuration.TryGetValue("SIMPLEBIM3_STARTUP", startup))
        Assert.IsAssignableFrom(Of IModelViewModule)(modules(New Guid(startup)))
        Assert.Contains(New Guid(startup), addon.Modules)
        Assert.NotNull(addon.Image)
    End Sub

End Class
