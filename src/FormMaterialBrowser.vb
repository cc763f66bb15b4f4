' Shows a web page of material details for the rows selected in a model player. The player's
' RowViewSelectionChanged event, or a direct SetRowSelection call, passes the selection to
' ProcessSelection, which reads each selected row of the SELTATOR:MAT table with GetMaterial and
' compares the results with IsTheSameMaterial. When the materials agree it finds the first
' selected row present in the row-to-id dictionary and points the embedded browser at the base URL
' with that id and the bearer token. Player, base URL, token and dictionary are set once in the
' constructor and kept until the form is disposed.
Imports System.Windows.Forms
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Desktop.FormControls
Imports Datacubist.simplebim.Developer.Desktop.Players
Imports Datacubist.simplebim.Developer.Core.Application
Imports System.Web
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues

Public Class FormMaterialBrowser

    ''' <summary>
    ''' Setting the property navigates the browser at once; New Uri throws for a string that is not
    ''' an absolute URI, which "about:blank" is.
    ''' </summary>
    Property Url As String
        Get
            Return _url
        End Get
        Set(value As String)
            _url = value
            WbMaterial.Url = New Uri(value)
        End Set
    End Property
    Private _url As String
    Private WithEvents _modelPlayer As SingleModelPlayer
    Dim _idDic As Dictionary(Of Row, String)
    ''' <summary>
    ''' Acts as everything before the id's "=" in the page address; base "X?mat", id "42", token "T"
    ''' give "X?mat=42&amp;bearerToken=T".
    ''' </summary>
    Dim _baseUrl As String
    Dim _token As String


    Public Sub New(player As SingleModelPlayer, baseUrl As String, token As String, idDic As Dictionary(Of Row, String))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _modelPlayer = player
        _idDic = idDic
        _baseUrl = baseUrl
        _token = token
        Me.Icon = BitmapToIcon(My.Resources.small_64)

    End Sub


    ''' <summary>
    ''' If the player, the dictionary or the base URL is missing, the current page stays as it is;
    ''' an empty selection blanks the page.
    ''' </summary>
    Private Sub _modelPlayer_RowViewSelectionChanged(source As SingleModelPlayer, e As RowViewSelectionChangedEventArgs) Handles _modelPlayer.RowViewSelectionChanged
        If _modelPlayer Is Nothing Then Return
        If _idDic Is Nothing Then Return
        If String.IsNullOrWhiteSpace(_baseUrl) Then Return
        If e.HasSelection = True Then
            ProcessSelection(New RowViewCollection(e.Selection))

        Else
            Me.Url = "about:blank"
            Me.Text = "No material details were found."
        End If

    End Sub

    Private Sub ProcessSelection(rows As RowViewCollection)
        Dim matTable As Datacubist.simplebim.Developer.Core.DataCube.DataModel.Table
        ' If the model has no such table, the selection leaves the page and title unchanged.
        matTable = _modelPlayer.ActiveModel.Tables.Item(Constants.KEY_SELTATOR_MAT)
        If matTable IsNot Nothing Then

            Dim firsttime As Boolean = True
            Dim firstMat As MaterialResult = Nothing
            Dim equal = True
            For Each rv As RowView In rows
                ' Rows from other tables are left out of the material comparison but are still
                ' searched for an id below.
                If rv.Table.ModelTable Is matTable Then
                    If firsttime Then
                        firstMat = GetMaterial(rv.ModelRow)
                        firsttime = False
                    Else
                        Dim secondMat As MaterialResult = Nothing
                        secondMat = GetMaterial(rv.ModelRow)

                        ' Comparison is against the first material only, and the first mismatch
                        ' ends the loop, leaving the previous page shown.
                        If Not IsTheSameMaterial(firstMat, secondMat) Then
                            equal = False
                            Exit For
                        End If
                    End If
                End If
            Next

            If equal = True Then
                Dim uri As String = String.Empty
                Dim valuefound As Boolean = False
                For Each rv As RowView In rows
                    ' The first row in selection order that has an id decides the page, whichever
                    ' table it belongs to.
                    If _idDic.TryGetValue(rv.ModelRow, uri) Then
                        valuefound = True
                        Dim url As String = String.Empty
                        url = String.Format("{0}={1}&bearerToken={2}", _baseUrl, uri, _token)
                        Me.Url = $"{url}"
                        ' When no selected row came from the materials table, firstMat is Nothing
                        ' and the title becomes Nothing.
                        Me.Text = firstMat?.IfcMaterial
                        Exit For
                    End If
                Next

                If Not valuefound Then
                    Me.Url = "about:blank"
                    Me.Text = "No material details were found."
                End If

            End If
        End If
    End Sub

    Private Function IsTheSameMaterial(firstMat As MaterialResult, secondMat As MaterialResult) As Boolean
        Dim modl As Model = _modelPlayer.ActiveModel

        ' Materials match when class, material name and full name are equal, and their thicknesses
        ' are equal after rounding to the model's length unit. The EPD number is not compared. A row
        ' without a class or material name matches no other row.
        If firstMat Is Nothing OrElse secondMat Is Nothing Then Return False
        If (firstMat.Class = secondMat.Class AndAlso
                firstMat.IfcMaterial = secondMat.IfcMaterial) AndAlso
                firstMat.FullName = secondMat.FullName Then
            ' A row with a thickness never matches one without; two rows without thickness match
            ' on class and names alone.
            If firstMat.HasThickness AndAlso secondMat.HasThickness Then
                If UnitUtility.GetRoundedValue(firstMat.Thickness, CType(modl.Units.LengthUnit, Datacubist.simplebim.Developer.Core.Units.UnitDefinitionBase)) =
                    UnitUtility.GetRoundedValue(secondMat.Thickness, CType(modl.Units.LengthUnit, Datacubist.simplebim.Developer.Core.Units.UnitDefinitionBase)) Then
                    Return True
                End If
            ElseIf firstMat.HasThickness = False AndAlso secondMat.HasThickness = False Then
                Return True
            End If

        End If
        Return False
    End Function


    ''' <summary>
    ''' Class and material name are required, else Nothing is returned; thickness is optional, and
    ''' the unused MaterialResult arguments get empty strings or Nothing.
    ''' </summary>
    Private Function GetMaterial(matRow As Row) As MaterialResult
        Dim Category As String = Nothing
        Dim Name As String = Nothing
        Dim Thickness As MeasureValue = Nothing
        Dim FullName, EPDNumber As String
        FullName = String.Empty
        EPDNumber = String.Empty
        If matRow.Helper.TryGetString(Constants.KEY_SELTATOR_MAT_USED_BY_OBJECT_CLASS, Category) AndAlso
            matRow.Helper.TryGetString(Constants.KEY_SELTATOR_MAT_MATERIAL_NAME, Name) Then

            Dim hasThickness As Boolean = False
            If matRow.Helper.TryGetMeasureValue(Constants.KEY_SELTATOR_MAT_THICKNESS_CALC, Thickness) Then
                hasThickness = True
            ElseIf matRow.Helper.TryGetMeasureValue(Constants.KEY_SELTATOR_MAT_THICKNESS_CALC, Thickness) Then
                hasThickness = True
            End If

            matRow.Helper.TryGetString(Constants.KEY_SELTATOR_MAT_FULL_NAME, FullName)
            matRow.Helper.TryGetString(Constants.KEY_SELTATOR_MAT_EPDNUMBER, EPDNumber)

            If hasThickness Then
                ' Only the measure's number is kept, so IsTheSameMaterial rounds it with the
                ' model's length unit.
                Return New MaterialResult(Category, Name, Thickness.Value, String.Empty, Nothing, Nothing, String.Empty, FullName, EPDNumber)
            Else
                Return New MaterialResult(Category, Name, Nothing, String.Empty, Nothing, Nothing, String.Empty, FullName, EPDNumber)
            End If

        End If
        Return Nothing
    End Function

    Private Sub FormMaterialBrowser_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Setting a WithEvents field to Nothing detaches its handler, so a disposed form no longer
        ' reacts to selection changes.
        _modelPlayer = Nothing
        _idDic = Nothing
    End Sub

    ''' <summary>
    ''' This path skips the null checks in the event handler, so the form must still hold its player
    ''' and dictionary when called.
    ''' </summary>
    Public Sub SetRowSelection(rows As RowViewCollection)
        ProcessSelection(rows)
    End Sub

End Class
