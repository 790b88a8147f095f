''' <summary>The allergy page in a browser: its form as the last answer left it. Fields are named as in the
''' markup ("txtGeneric", "chkNKA"); a field of a repeater's entry row is found in its current row.</summary>
Public Class AllergyPage
    Private ReadOnly browser As Browser
    Private ReadOnly path As String
    Public Property Html As String

    Public Sub New(browser As Browser, path As String)
        Me.browser = browser
        Me.path = path
        Html = browser.Get(path)
    End Sub

    ''' <summary>The posted name of a control: the last one whose name ends in $id (the entry row), or the index-th.</summary>
    Public Function FieldName(id As String, Optional index As Integer = -1) As String
        Dim names As List(Of String) = Regex.Matches(Html, "name=""([^""]*\$" & id & "|" & id & ")""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Return names(If(index < 0, names.Count - 1, index))
    End Function

    ''' <summary>The form's values, as a browser sends them: disabled fields and buttons left out.</summary>
    Public Function Form() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim attribute = Function(name As String) WebUtility.HtmlDecode(Regex.Match(tag.Value, " " & name & "=""([^""]*)""").Groups(1).Value)
            Dim type As String = attribute("type")
            If attribute("name") = "" OrElse tag.Value.Contains("disabled=") OrElse type = "image" OrElse type = "submit" Then Continue For
            If type = "checkbox" Then
                If tag.Value.Contains("checked=") Then fields(attribute("name")) = "on"
            Else
                fields(attribute("name")) = attribute("value")
            End If
        Next
        For Each list As Match In Regex.Matches(Html, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            If list.Value.Contains("disabled=") Then Continue For
            Dim selected As Match = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            fields(list.Groups(1).Value) = If(selected.Success, selected, Regex.Match(list.Groups(2).Value, "<option value=""([^""]*)""")).Groups(1).Value
        Next
        Return fields
    End Function

    ''' <summary>Posts the form with the given fields typed in, pressing an image button ("imgAdd", "imgRemove" with
    ''' the row's index), the Save button ("btSave"), or nothing (a box's auto postback with "__EVENTTARGET").</summary>
    Public Function Post(typed As Dictionary(Of String, String), Optional press As String = Nothing, Optional repeater As String = "rptAllergy", Optional index As Integer = -1) As AllergyPage
        Dim fields As Dictionary(Of String, String) = Form()
        For Each field In typed
            Dim name As String = If(field.Key.StartsWith("__"), field.Key, FieldName(If(field.Key = "chkNKA", "chkNKA", "rpt\w+\$ctl\d+\$" & field.Key)))
            If field.Value Is Nothing Then fields.Remove(name) Else fields(name) = field.Value
        Next
        If press = "btSave" Then
            fields("btSave") = "Save"
        ElseIf press IsNot Nothing Then
            Dim button As String = FieldName(repeater & "\$ctl\d+\$" & press, index)
            fields(button & ".x") = "4"
            fields(button & ".y") = "4"
        End If
        Html = browser.Post(path, fields)
        Return Me
    End Function

    Public Function Add(repeater As String, typed As Dictionary(Of String, String)) As AllergyPage
        Return Post(typed, "imgAdd", repeater)
    End Function

    Public Function Save(Optional typed As Dictionary(Of String, String) = Nothing) As AllergyPage
        Return Post(If(typed, New Dictionary(Of String, String)), "btSave")
    End Function

    ''' <summary>The listed drug allergies as "generic|brand|remarks" (with " E" after an external medicine's generic).</summary>
    Public Function Drugs() As List(Of String)
        Return Regex.Matches(Html, "<tr>\s*<td[^>]*>\s*(<span[^>]*> E </span>)?.*?lblGName[^>]*>([^<]*)<.*?lblBName[^>]*>([^<]*)<.*?(?:lblRemarks[^>]*>([^<]*)<.*?)?</tr>", RegexOptions.Singleline).
            Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(2).Value & If(m.Groups(1).Success, " E", "") & "|" & m.Groups(3).Value & "|" & m.Groups(4).Value)).ToList()
    End Function

    ''' <summary>The listed other allergies as "type|details|remarks".</summary>
    Public Function Others() As List(Of String)
        Return Regex.Matches(Html, "lblAlgType[^>]*>([^<]*)<.*?lblOtherAllergy[^>]*>([^<]*)<.*?(?:lblOtherRemarks[^>]*>([^<]*)<.*?)?</tr>", RegexOptions.Singleline).
            Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value & "|" & m.Groups(2).Value & "|" & m.Groups(3).Value)).ToList()
    End Function

    ''' <summary>The input tag of a control (the entry row's, for a repeater's).</summary>
    Public Function Tag(id As String) As String
        Return Regex.Matches(Html, "<(input|select)[^>]*id=""[^""]*" & id & "[^""]*""[^>]*>").Cast(Of Match)().Last().Value
    End Function
End Class
