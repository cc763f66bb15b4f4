''' <summary>
''' Hard-coded namespace for the add-in. These values must be consistent with your model.
''' </summary>
Friend Class Constants

    'http://www.eur-lex.europa.eu/LexUriServ/LexUriServ.do?uri=OJ:L:2010:155:0005:0017:EN:PDF

#Region "Keys for SeltaDex"

    ''' <summary>
    ''' These login keys carry no SELTATOR prefix, unlike every other key in this class.
    ''' </summary>
    Friend Const RIBBON_TOOL_LOGIN_USER As String = "Login_User"
    Friend Const RIBBON_TOOL_LOGIN_PASSWORD As String = "Login_Pwd"
    Friend Const RIBBON_TOOL_LOGIN_MESSAGE As String = "Login_Message"

#End Region

#Region "RESULT MODEL NAMESPACE"

    ''' <summary>
    ''' Must match AddonSeltaDex.Name.
    ''' </summary>
    Friend Const ADDON_NAME As String = "SeltaDex®"

    ''' <summary>
    ''' Must match AddonSeltaDex.Guid.
    ''' </summary>
    Friend Const ADDON_GUID As String = "3A11B8A6-F440-4770-9D31-33795B8A69CD"

    ''' <summary>
    ''' The material browser uses this value as the name of the table it fetches from the active
    ''' model's Tables; only selected rows from that table are compared as materials, so changing it
    ''' makes the browser skip every selection.
    ''' </summary>
    Friend Const KEY_SELTATOR_MAT As String = "SELTATOR:MAT"
    Friend Const KEY_SELTATOR_RESULTS_ABSOLUTE As String = "SELTATOR:RESULTS:ABSOLUTE"
    Friend Const KEY_SELTATOR_RESULTS_BYVOLUME As String = "SELTATOR:RESULTS:BYVOLUME"
    Friend Const KEY_SELTATOR_RESULTS_STATUS As String = "SELTATOR:RESULTS:STATUS"
    Friend Const KEY_SELTATOR_RESULTS_DETAILS As String = "SELTATOR:RESULTS:DETAILS"
    ''' <summary>
    ''' The constant's name says PERCENTAGEOFPROJECTCO2 but its value ends in IMPACTPERCENTAGE, so
    ''' callers should use the constant rather than retyping either string.
    ''' </summary>
    Friend Const KEY_SELTATOR_RESULTS_PERCENTAGEOFPROJECTCO2 As String = "SELTATOR:RESULTS:IMPACTPERCENTAGE"
    Friend Const KEY_SELTATOR_RESULTS_INTENSITYCLUSTER As String = "SELTATOR:RESULTS:INTENSITYCLUSTER"

    ''' <summary>
    ''' These are the values expected under KEY_SELTATOR_RESULTS_STATUS.
    ''' </summary>
    Friend Const VALUE_SELTATOR_RESULTS_STATUS_SUCCESS As String = "Success"
    Friend Const VALUE_SELTATOR_RESULTS_STATUS_IGNORED As String = "Ignored"
    Friend Const VALUE_SELTATOR_RESULTS_STATUS_AMBIGUOUS As String = "Ambiguous"

    Friend Const KEY_SELTATOR_MAT_USED_BY As String = "SELTATOR:MAT:USEDBY"
    ''' <summary>
    ''' The material browser requires both this key and BELONGS_TO_CLASS on a row; a row lacking
    ''' either yields no material and matches no other row.
    ''' </summary>
    Friend Const KEY_SELTATOR_MAT_MATERIAL_NAME As String = "SELTATOR:MAT:MATERIAL_NAME"  ' This is what simplebim (SIM) uses as a unique value (COMMON is used as an alternative case)
    ''' <summary>
    ''' The value ends in FULL_NAME_SELTADEX rather than FULL_NAME; the browser reads it optionally
    ''' and requires it to be equal when matching two materials.
    ''' </summary>
    Friend Const KEY_SELTATOR_MAT_FULL_NAME As String = "SELTATOR:MAT:FULL_NAME_SELTADEX"
    Friend Const KEY_SELTATOR_MAT_MATERIAL_DESCRIPTION As String = "SELTATOR:MAT:MATERIAL_DESCRIPTION"
    Friend Const KEY_SELTATOR_MAT_USED_BY_OBJECT_CLASS As String = "SELTATOR:MAT:BELONGS_TO_CLASS"
    Friend Const KEY_SELTATOR_MAT_USED_BY_TYPE As String = "SELTATOR:MAT:USED_BY_TYPE"
    Friend Const KEY_SELTATOR_MAT_USED_BY_ROLE As String = "SELTATOR:MAT:USED_BY_ROLE"

    Friend Const KEY_SELTATOR_MAT_THICKNESS As String = "SELTATOR:MAT:THICKNESS"
    Friend Const KEY_SELTATOR_MAT_NET_AREA As String = "SELTATOR:MAT:NET_AREA"
    Friend Const KEY_SELTATOR_MAT_NET_VOLUME As String = "SELTATOR:MAT:NET_VOLUME"

    ''' <summary>
    ''' The material browser reads thickness from the (CALC) key, not from
    ''' KEY_SELTATOR_MAT_THICKNESS.
    ''' </summary>
    Friend Const KEY_SELTATOR_MAT_THICKNESS_CALC As String = "SELTATOR:MAT:THICKNESS_(CALC)"
    ''' <summary>
    ''' The (CALC) values keep their parentheses, so they differ from the plain NET_AREA and
    ''' NET_VOLUME keys above.
    ''' </summary>
    Friend Const KEY_SELTATOR_MAT_NET_AREA_CALC As String = "SELTATOR:MAT:NET_AREA_(CALC)"
    Friend Const KEY_SELTATOR_MAT_NET_VOLUME_CALC As String = "SELTATOR:MAT:NET_VOLUME_(CALC)"

    Friend Const KEY_SELTATOR_MAT_COMPOSITE As String = "SELTATOR:MAT:COMPOSITE"  'As Object

    Friend Const KEY_SELTATOR_MAT_QUANTITY_TYPE As String = "SELTATOR:MAT:QUANTITY_TYPE"

    Friend Const KEY_SELTATOR_MAT_BROKEN_GEOMETRY As String = "SELTATOR:MAT:BROKEN_GEOMETRY"
    Friend Const KEY_SELTATOR_MAT_STRUCTURAL As String = "SELTATOR:MAT:STRUCTURAL"

    ''' <summary>
    ''' The browser reads this value into each material but it plays no part in the title or the
    ''' page address.
    ''' </summary>
    Friend Const KEY_SELTATOR_MAT_EPDNUMBER As String = "SELTATOR:MAT:EPDNUMBER"
    Friend Const KEY_SELTATOR_MAT_SOLIDITY As String = "SELTATOR:MAT:SOLIDITY"
    Friend Const KEY_SELTATOR_MAT_SOLIDITY_USER As String = "SELTATOR:MAT:SOLIDITYUSER"

    Friend Const VALUE_NO_MATERIAL As String = "[NO MATERIAL]"

    Friend Const TEMPLATE_KEY As String = "SELTATOR:SELTADEX"


#End Region

#Region "CLASSIFICATION NAMESPACE"


    Friend Const CLASSIFICATION_ADDITIONAL As String = "SELTATOR:CLASSIFICATION:ADDITIONAL"
    Friend Const CLASSIFICATION_RESULTS As String = "SELTATOR:CLASSIFICATION:RESULTS"

#End Region

    ''' <summary>
    ''' The private constructor stops the class from being instantiated, so its members are reached
    ''' only as Constants.NAME.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
