' Holds a category from JSON; only its name is shown by views honouring Browsable.
Imports Newtonsoft.Json
Public Class Category
    <JsonProperty("category_name")>
    Public Property CategoryName As String
    <JsonProperty("category_id"), ComponentModel.Browsable(False)>
    Public Property CategoryID As String
    <ComponentModel.Browsable(False)>
    Public Property CategoryAttribute As Char
End Class
