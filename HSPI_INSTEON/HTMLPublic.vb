Imports System.Text

''' <summary>
''' A name and its value: a posted form field, or an option of a drop-down list.
''' </summary>
Public Structure Pair
    Public Name As String
    Public Value As String
End Structure

''' <summary>
''' The plug-in's page helpers: form elements, and the fields of a posted form.
''' </summary>
Public Module HTMLPublic

    ''' <summary>
    ''' Opens a form that posts to action ("" posts back to the page's own link).
    ''' </summary>
    Function HTML_StartForm(ByVal action As String) As String
        If action = "" Then Return "<form method=""post"">" & vbCrLf
        Return "<form method=""post"" action=""" & action & """>" & vbCrLf
    End Function

    Function AddHidden(ByVal name As String, ByVal Value As String) As String
        Return "<input type=""hidden"" name=""" & name & """ value=""" & Value & """>"
    End Function

    ''' <summary>
    ''' A submit button (or, with submit False, a plain button running onClick); its name=value is
    ''' posted when it is clicked.
    ''' </summary>
    Function FormButton(ByVal name As String, ByVal Value As String, ByVal onClick As String, ByVal style As String, ByVal cssClass As String, ByVal submit As Boolean) As String
        Dim s As New StringBuilder
        s.Append("<input " & style & " class=""" & cssClass & """ type=""" & If(submit, "submit", "button") & """ name=""" & name & """ value=""" & Value & """")
        If onClick <> "" Then s.Append(" onclick=""" & onClick & """")
        s.Append(">" & vbCrLf)
        Return s.ToString
    End Function

    ''' <summary>
    ''' A non-empty label is put on its own line above the field, unless sameLine.
    ''' </summary>
    Function FormTextBox(ByVal label As String, ByVal Name As String, ByVal Value As String, ByVal fieldsize As Integer, ByVal sameLine As Boolean) As String
        Dim newline As String = ""
        If label <> "" And Not sameLine Then newline = "<br>"
        Return label & newline & "<input class=""formtext"" type=""text"" size=""" & fieldsize.ToString & """ name=""" & Name & """ value=""" & Value & """>" & vbCrLf
    End Function

    ''' <summary>
    ''' selected is a zero-based index into options; with submitOnChange, choosing an option submits
    ''' the form.
    ''' </summary>
    Function FormDropDown(ByVal label As String, ByVal Name As String, ByVal options() As Pair, ByVal option_count As Integer, ByVal selected As Integer, ByVal submitOnChange As Boolean) As String
        Dim s As New StringBuilder
        If label <> "" Then s.Append(label & "<br>")
        s.Append("<select class=""formdropdown"" name=""" & Name & """ size=""1""" & If(submitOnChange, " onchange=""submit();""", "") & ">" & vbCrLf)
        For i As Integer = 0 To option_count - 1
            s.Append("<option " & If(i = selected, "selected ", "") & "value=""" & options(i).Value & """>" & options(i).Name & "</option>" & vbCrLf)
        Next
        s.Append("</select>" & vbCrLf)
        Return s.ToString
    End Function

    ''' <summary>
    ''' A checkbox that posts name=value when checked.
    ''' </summary>
    Function FormCheckBox(ByVal label As String, ByVal Name As String, ByVal Value As String, ByVal checked As Boolean, ByVal submitOnChange As Boolean) As String
        Return "<input type=""checkbox"" name=""" & Name & """ value=""" & Value & """" & If(checked, " checked", "") & If(submitOnChange, " onclick=""submit();""", "") & ">" & label & vbCrLf
    End Function

    ''' <summary>
    ''' Splits a posted "name=value&amp;name=value" body into pairs, URL-decoding both sides;
    ''' count is the number of pairs.
    ''' </summary>
    Public Sub GetFormData(ByVal data As String, ByRef count As Long, ByRef pairs() As Pair)
        Dim fields() As String = If(data, "").Split("&"c).Where(Function(f) f <> "").ToArray
        count = fields.Length
        ReDim pairs(Math.Max(fields.Length - 1, 0))
        For i As Integer = 0 To fields.Length - 1
            Dim x As Integer = fields(i).IndexOf("=")
            pairs(i).Name = Web.HttpUtility.UrlDecode(If(x < 0, fields(i), fields(i).Substring(0, x)))
            pairs(i).Value = Web.HttpUtility.UrlDecode(If(x < 0, "", fields(i).Substring(x + 1)))
        Next
    End Sub
End Module
