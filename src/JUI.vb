''' <summary>
''' Builds HTML markup strings for form controls, each by appending fixed tag text and the caller's
''' arguments to a StringBuilder and returning the result. Every control has a change or click
''' handler that calls PostBackFunction with the element and a page path built from utils.IFACE_NAME
''' as "IFACE_NAME/IFACE_NAME.html". The functions share no state apart from the constant q and can
''' be called in any order.
''' </summary>
Module JUI
    ''' <summary>
    ''' q holds one double-quote character, because the four-quote literal escapes a quote. It wraps
    ''' handler attribute values that contain single quotes themselves.
    ''' </summary>
    Public Const q As String = """"

    Public Function JuiDropdown(ByVal name As String, kvpList As List(Of KeyValuePair(Of String, Integer)), selected As Integer, hint As String) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("<div Class=""jui-view""><span title=""")
        sb.Append(hint)
        sb.Append(""">")
        ' The select's name and id are both set to name, so one string identifies it in the posted
        ' form and in the page.
        sb.Append("<Select Class=""mdb-select md-form jui-input"" onChange=" & q & "PostBackFunction(this,'" + utils.IFACE_NAME + "/" + utils.IFACE_NAME + ".html');" & q & " name=""")
        sb.Append(name)
        sb.Append(""" id=""")
        sb.Append(name)
        sb.Append(""">")
        ' Key becomes the visible text and Value the submitted number. For example, the list
        ' ("Off",0),("On",1) with selected 1 marks only the second option. Every option whose
        ' Value equals selected is marked.
        For Each kvp As KeyValuePair(Of String, Integer) In kvpList
            sb.Append("<option value = """)
            sb.Append(kvp.Value.ToString)
            sb.Append("""")
            If kvp.Value = selected Then
                sb.Append(" selected")
            End If
            sb.Append(">")
            sb.Append(kvp.Key)
            sb.Append("</Option>")
        Next
        sb.Append("</select></span></div>")

        ' Assigning to the function name sets the return value. Clearing sb afterwards does not
        ' change the string that was already produced.
        JuiDropdown = sb.ToString()
        sb = Nothing

        'Select type https://mdbootstrap.com/docs//jquery/content/forms/select/
    End Function

    Public Function JuiTextBox(ByVal name As String, ByVal size As String, ByVal value As String, hint As String) As String
        Dim sb As New System.Text.StringBuilder
        ' size and value go into their attributes exactly as passed, so the caller supplies any
        ' formatting.
        sb.Append("<div Class=""md-form md-outline jui-view""><input type = ""text"" size=""")
        sb.Append(size)
        sb.Append(""" Title = """)
        sb.Append(hint)
        sb.Append(""" name = """)
        sb.Append(name)
        sb.Append(""" onChange=" & q & "PostBackFunction(this,'" + utils.IFACE_NAME + "/" + utils.IFACE_NAME + ".html');" & q & " Class=""form-control jui-input"" value=""")
        sb.Append(value)
        sb.Append("""></div>")

        JuiTextBox = sb.ToString
        sb = Nothing
    End Function

    Public Function JuiButton(ByVal name As String, ByVal label As String, hint As String) As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("<span title = """)
        sb.Append(hint)
        sb.Append(""">")
        sb.Append("<button class=""btn btn-primary btn-block jui-view jui-button text-samecase"" type=""button"" onClick=" & q & "PostBackFunction(this,'" + utils.IFACE_NAME + "/" + utils.IFACE_NAME + ".html');" & q & " name=""")
        sb.Append(name)
        sb.Append(""">")
        sb.Append(label)
        sb.Append("</button></span>")

        JuiButton = sb.ToString
        sb = Nothing
    End Function

    Public Function JuiRadio(ByVal name As String, ByVal stringList As List(Of String), ByVal selected As Integer, Optional hint As String = "") As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("<div Class='jui-view'>")
        ' idx is the zero-based position in stringList. It builds the ids name0, name1 and so on,
        ' fills each value, and is compared with selected. A selected value of -1 or one past the
        ' end therefore checks no button.
        Dim idx As Integer = 0
        For Each s As String In stringList
            sb.Append("<div Class='jui-toggle jui-selectlist-radio-Option'>")
            sb.Append("<Label Class='jui-toggle-text' for='")
            sb.Append(name)
            sb.Append(idx.ToString)
            sb.Append("'>")
            sb.Append(s)
            sb.Append("</label><span Class='form-check jui-toggle-control'><span title='")
            sb.Append(hint)
            sb.Append("'><input Type ='radio' title='")
            sb.Append(hint)
            sb.Append("' Class='form-check-input jui-input'")
            ' At most one button is checked, because only one idx can equal selected.
            If (idx = selected) Then
                sb.Append(" checked='checked' ")
            End If
            sb.Append("id='")
            sb.Append(name)
            sb.Append(idx.ToString)
            sb.Append("' name='")
            sb.Append(name)
            sb.Append("' value='")
            sb.Append(idx.ToString)
            ' This attribute is single-quoted, so q wraps the page path here instead of the whole
            ' handler, which is the reverse of the other controls. The input tag is not explicitly
            ' closed before the following label.
            sb.Append("' onClick='PostBackFunction(this," & q & utils.IFACE_NAME + "/" + utils.IFACE_NAME + ".html" & q & ");'><label class='form-check-label jui-toggle-checkbox-label' for='")
            sb.Append(name)
            sb.Append(idx.ToString)
            sb.Append("'/></span></span></div>")
            idx += 1
        Next
        sb.Append("</div>")

        JuiRadio = sb.ToString
        sb = Nothing
    End Function


    Public Function JuiCheckbox(ByVal name As String, ByVal label As String, bChecked As Boolean, hint As String) As String
        ' sChecked stays empty unless bChecked is True, in which case it adds the bare checked
        ' attribute.
        Dim sChecked As String = ""
        If bChecked = True Then sChecked = " checked"
        Dim sb As New System.Text.StringBuilder

        sb.Append("<div Class=""jui-view jui-toggle""><Label Class=""jui-toggle-text"" for=""")
        sb.Append(name)
        sb.Append(""">")
        sb.Append(label)
        sb.Append("</label><span Class=""jui-toggle-control""  title=""")
        sb.Append(hint)
        sb.Append("""><span Class=""form-check form-check-inline jui-toggle-checkbox"">")
        sb.Append("<input Type =""checkbox"" class=""form-check-input jui-input"" name=""")
        sb.Append(name)
        sb.Append(""" id=""")
        sb.Append(name)
        sb.Append(""" onClick=" & q & "PostBackFunction(this,'" + utils.IFACE_NAME + "/" + utils.IFACE_NAME + ".html');" & q)
        sb.Append(sChecked)
        sb.Append("><Label Class=""form-check-label jui-toggle-checkbox-label"" For=""")
        sb.Append(name)
        sb.Append("""></label><span title=""")
        sb.Append(hint)
        sb.Append("""></span></span></div>")

        JuiCheckbox = sb.ToString
        sb = Nothing
    End Function

End Module
