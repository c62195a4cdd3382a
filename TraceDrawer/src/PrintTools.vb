Imports System.Text

Module PrintTools
#Region "Print-related methods"


    ''' <summary>
    ''' One column of a table built by CreateStampaTable; each field is copied into the matching
    ''' attribute of a generated column element, and width is written as its decimal string.
    ''' </summary>
    Structure TableColumn
        Public name As String
        Public label As String
        Public width As Integer
        Public align As String
    End Structure

    ''' <summary>
    ''' RTF control words for bold, underline and italic, padded with spaces on both sides so they
    ''' never fuse with the control word or text next to them; BuildTableRTF uses the bold pair to
    ''' mark the header row.
    ''' </summary>
    Public Const _RTF_BOLD_START As String = " \b "
    Public Const _RTF_BOLD_END As String = " \b0 "
    Public Const _RTF_UNDERLINE_START As String = " \ul "
    Public Const _RTF_UNDERLINE_END As String = " \ulnone "
    Public Const _RTF_ITALIC_START As String = " \i "
    Public Const _RTF_ITALIC_END As String = " \i0 "

    ''' <summary>
    ''' Element and attribute names shared by the XML builders and lookups below, so generated nodes
    ''' and later queries use the same spelling.
    ''' </summary>
    Public Const _NAME_COLUMNS As String = "columns"
    Public Const _NAME_COLUMN As String = "column"
    Public Const _ATTRIBUTE_Y As String = "y"
    Public Const _ATTRIBUTE_HEIGHT As String = "height"
    Public Const _ATTRIBUTE_FONT_FAMILY As String = "family"
    Public Const _ATTRIBUTE_SIZE As String = "size"
    Public Const _ATTRIBUTE_WIDTH As String = "width"
    Public Const _ATTRIBUTE_CELL_HEIGHT As String = "cellHeight"
    Public Const _ATTRIBUTE_NAME As String = "name"
    Public Const _ATTRIBUTE_SOURCE As String = "dataSource"
    Public Const _ATTRIBUTE_VALUE As String = "value"
    Public Const _ATTRIBUTE_LABEL As String = "label"
    Public Const _ATTRIBUTE_FORMAT_MASK As String = "FormatMask"
    Public Const _ATTRIBUTE_SUBTOTAL_TYPE As String = "subTotalType"
    Public Const _ATTRIBUTE_PREFIX As String = "prefix"
    Public Const _ATTRIBUTE_ALIGN As String = "align"

    Public Const _COLUMN_FORMAT_IMAGE As String = "Image"
    Public Const _COLUMN_FORMAT_DEFAULT As String = ""

    ''' <summary>
    ''' Adds a parameter element with the given name and default value under the report's parameters
    ''' element, or overwrites the default value if a parameter of that name already exists, so
    ''' calling it twice never creates a duplicate.
    ''' </summary>
    Public Sub AddPrintParameter(ByVal name As String, ByVal defaultValue As String, ByVal reportXML As System.Xml.XmlDocument)
        Dim paramNode, parameters As System.Xml.XmlNode
        Dim parameter As System.Xml.XmlElement

        ' The report must already contain a parameters element; if none exists, parameters is
        ' Nothing and the next line throws.
        parameters = reportXML.SelectSingleNode("//parameters")
        ' The path starts with "//", so the search covers the whole document rather than only the
        ' children of parameters; the first parameter with this name anywhere is the one that gets
        ' updated.
        paramNode = parameters.SelectSingleNode("//parameter[@name='" & name & "']")
        If paramNode Is Nothing Then
            parameter = reportXML.CreateElement("parameter")
            parameter.SetAttribute(_ATTRIBUTE_NAME, name)
            parameter.SetAttribute("defaultValue", defaultValue)
            parameters.AppendChild(parameter)
        Else
            ' An existing parameter must already carry a defaultValue attribute; the attribute is
            ' changed in place, not created.
            paramNode.Attributes("defaultValue").Value = defaultValue
        End If

    End Sub

    ''' <summary>
    ''' Builds a complete table element with fixed defaults (18-unit cell height, shown header,
    ''' every-page layout) plus the caller's position, size, data source, sort expression, columns
    ''' and border colour. The element belongs to a new, separate XmlDocument, so it has to be
    ''' imported into the target report (for example with ImportNode) before it can be appended
    ''' there.
    ''' </summary>
    Public Function CreateStampaTable(ByVal tableName As String, ByVal xPosition As Integer, ByVal yPosition As Integer, _
                ByVal width As Integer, ByVal height As Integer, _
                ByVal source As String, ByVal sortExpression As String, ByVal columns() As TableColumn, _
                ByVal borderColor As Color) As System.Xml.XmlElement
        Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim table As System.Xml.XmlElement = doc.CreateElement("table")
        table.SetAttribute(_ATTRIBUTE_NAME, tableName)
        table.SetAttribute("x", xPosition.ToString())
        table.SetAttribute(_ATTRIBUTE_Y, yPosition.ToString())
        table.SetAttribute(_ATTRIBUTE_WIDTH, width.ToString())
        table.SetAttribute(_ATTRIBUTE_HEIGHT, height.ToString())
        table.SetAttribute(_ATTRIBUTE_SOURCE, source)
        table.SetAttribute("drawEmptyRows", "False")
        table.SetAttribute("showHeader", "True")
        table.SetAttribute(_ATTRIBUTE_CELL_HEIGHT, "18")
        table.SetAttribute("horAlignment", "None")
        table.SetAttribute("verAlignment", "None")
        table.SetAttribute("Layout", "EveryPage")
        table.SetAttribute("Selectable", "True")

        Dim lastNode As System.Xml.XmlElement
        Dim parentNode As System.Xml.XmlElement

        lastNode = doc.CreateElement("header")
        table.AppendChild(lastNode)
        lastNode.SetAttribute("headerColor", "DarkGray")
        lastNode.SetAttribute("headerFontColor", "Black")
        parentNode = lastNode

        lastNode = doc.CreateElement("font")
        parentNode.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_FONT_FAMILY, "Tahoma")
        lastNode.SetAttribute("Size", "8")
        lastNode.SetAttribute("style", "Bold")
        lastNode.SetAttribute("underline", "False")
        parentNode = lastNode

        lastNode = doc.CreateElement("dataRows")
        table.AppendChild(lastNode)
        lastNode.SetAttribute("dataFontColor", "Black")
        lastNode.SetAttribute("backgroundColor", "White")
        lastNode.SetAttribute("alterDataCondition", "")
        lastNode.SetAttribute("alterDataColor", "Red")
        lastNode.SetAttribute("alterDataBackColor", "AntiqueWhite")
        lastNode.SetAttribute("subtotalsColor", "Black")
        parentNode = CType(parentNode.CloneNode(True), System.Xml.XmlElement)
        lastNode.AppendChild(parentNode)
        parentNode.RemoveAttribute("style")
        parentNode = lastNode

        lastNode = doc.CreateElement("alternateBackColor")
        parentNode.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "True")
        lastNode = doc.CreateElement("alternatingBackColor")
        parentNode.AppendChild(lastNode)
        lastNode.SetAttribute("color", "Gainsboro")

        lastNode = doc.CreateElement("filterExpression")
        parentNode.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "")
        lastNode = doc.CreateElement("sortExpression")
        parentNode.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, sortExpression)

        ' The columns element follows dataRows as a direct child of table, and each TableColumn
        ' becomes one column child in array order.
        lastNode = doc.CreateElement(_NAME_COLUMNS)
        table.AppendChild(lastNode)
        parentNode = lastNode

        ' Every column gets an empty format mask, subtotal type "none" and an empty prefix; only
        ' name, label, width and align come from the caller.
        For Each col As TableColumn In columns
            lastNode = doc.CreateElement(_NAME_COLUMN)
            parentNode.AppendChild(lastNode)
            lastNode.SetAttribute(_ATTRIBUTE_NAME, col.name)
            lastNode.SetAttribute(_ATTRIBUTE_LABEL, col.label)
            lastNode.SetAttribute(_ATTRIBUTE_FORMAT_MASK, "")
            lastNode.SetAttribute(_ATTRIBUTE_SUBTOTAL_TYPE, "none")
            lastNode.SetAttribute(_ATTRIBUTE_PREFIX, "")
            lastNode.SetAttribute(_ATTRIBUTE_WIDTH, col.width.ToString())
            lastNode.SetAttribute(_ATTRIBUTE_ALIGN, col.align)
        Next

        lastNode = doc.CreateElement("border")
        table.AppendChild(lastNode)
        ' ToKnownColor returns 0 for a colour that isn't a named known colour, such as one built
        ' from ARGB values, so such a colour is written as "0" instead of a name.
        lastNode.SetAttribute("color", borderColor.ToKnownColor.ToString)

        Return table
    End Function


    ''' <summary>
    ''' Builds a picture box element placed on the first page only, with an empty file value, no
    ''' stretching, a zero-width black border and an export quality of 80. Like the other builders,
    ''' it lives in its own XmlDocument and must be imported before it is appended to a report.
    ''' </summary>
    Public Function CreateStampaPicturebox(ByVal imageName As String, ByVal xPosition As Integer, ByVal yPosition As Integer, _
            ByVal width As Integer, ByVal height As Integer) As System.Xml.XmlElement
        Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim picturebox As System.Xml.XmlElement = doc.CreateElement("pictureBox")
        picturebox.SetAttribute(_ATTRIBUTE_NAME, imageName)
        picturebox.SetAttribute("x", xPosition.ToString())
        picturebox.SetAttribute(_ATTRIBUTE_Y, yPosition.ToString())
        picturebox.SetAttribute(_ATTRIBUTE_WIDTH, width.ToString())
        picturebox.SetAttribute(_ATTRIBUTE_HEIGHT, height.ToString())
        picturebox.SetAttribute("horAlignment", "None")
        picturebox.SetAttribute("verAlignment", "None")
        picturebox.SetAttribute("Layout", "FirstPage")
        picturebox.SetAttribute("Selectable", "True")

        Dim lastNode As System.Xml.XmlElement

        lastNode = doc.CreateElement("file")
        picturebox.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "")

        lastNode = doc.CreateElement("stretch")
        picturebox.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "False")

        lastNode = doc.CreateElement("border")
        picturebox.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_WIDTH, "0")
        lastNode.SetAttribute("color", "Black")

        lastNode = doc.CreateElement("pdfExportQuality")
        picturebox.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "80")

        Return picturebox
    End Function


    ''' <summary>
    ''' Builds a text field element holding the given text, left- and top-aligned, in 10-point
    ''' Tahoma, black on a transparent background, with padding 2, spacing 3, overflow display on
    ''' and a zero-width border. The element belongs to a new document, so the caller must import it
    ''' into the report.
    ''' </summary>
    Public Function CreateStampaTextbox(ByVal textboxName As String, ByVal text As String, ByVal xPosition As Integer, ByVal yPosition As Integer, _
            ByVal width As Integer, ByVal height As Integer) As System.Xml.XmlElement
        Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim textfield As System.Xml.XmlElement = doc.CreateElement("textField")
        textfield.SetAttribute(_ATTRIBUTE_NAME, textboxName)
        textfield.SetAttribute("x", xPosition.ToString())
        textfield.SetAttribute(_ATTRIBUTE_Y, yPosition.ToString())
        textfield.SetAttribute(_ATTRIBUTE_WIDTH, width.ToString())
        textfield.SetAttribute(_ATTRIBUTE_HEIGHT, height.ToString())
        textfield.SetAttribute("horAlignment", "None")
        textfield.SetAttribute("verAlignment", "None")
        textfield.SetAttribute("Layout", "FirstPage")
        textfield.SetAttribute("Selectable", "True")

        Dim lastNode As System.Xml.XmlElement
        lastNode = doc.CreateElement("text")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute("horAlignment", "Left")
        lastNode.SetAttribute("verAlignment", "Top")
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, text)

        lastNode = doc.CreateElement("font")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_FONT_FAMILY, "Tahoma")
        lastNode.SetAttribute(_ATTRIBUTE_SIZE, "10")
        lastNode.SetAttribute("underline", "False")

        lastNode = doc.CreateElement("textPadding")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "2")

        lastNode = doc.CreateElement("textSpacing")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "3")

        lastNode = doc.CreateElement("overflowTextDisplay")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "True")

        lastNode = doc.CreateElement("textOrientation")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_VALUE, "Horizontal")

        lastNode = doc.CreateElement("foregroundColor")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute("color", "Black")

        lastNode = doc.CreateElement("backgroundColor")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute("color", "Transparent")

        lastNode = doc.CreateElement("border")
        textfield.AppendChild(lastNode)
        lastNode.SetAttribute(_ATTRIBUTE_WIDTH, "0")
        lastNode.SetAttribute("color", "Black")


        Return textfield
    End Function

    ''' <summary>
    ''' Turns a DataTable into RTF table rows: each row becomes a \trowd…\row block with bordered
    ''' cells. Array cells become coloured markers when useColor is set, and every other cell
    ''' becomes escaped text. With useColor, a colour table is emitted first. The returned string is
    ''' a fragment with no enclosing {\rtf header.
    ''' </summary>
    Public Function BuildTableRTF(ByVal table As DataTable, _
                            ByVal showHeader As Boolean, _
                            ByVal useColor As Boolean) As String
        Dim tableString As New StringBuilder
        Dim pixelColor As System.Drawing.Color
        Dim row As DataRow
        Dim col As DataColumn
        Dim i, k, rowCount, colCount As Integer
        Dim columnWidths() As Integer

        Dim bytes() As Byte

        ' The header is inserted as row 0 of the caller's own DataTable, so the table is changed
        ' after the call. Each column must accept a string, or a byte array for "color" columns.
        If showHeader Then
            row = table.NewRow

            i = 0
            For Each col In table.Columns
                ' Captions starting with "ka" or "kd" keep their case as written; "color" columns
                ' get a one-byte array, which later passes the Array checks but is skipped as too
                ' short to be an image; every other caption is converted to proper case.
                If col.Caption.ToLower.StartsWith("ka") OrElse col.Caption.ToLower.StartsWith("kd") Then
                    row.Item(i) = col.Caption
                ElseIf col.Caption.ToLower.StartsWith("color") Then
                    row.Item(i) = New Byte() {0}
                Else
                    row.Item(i) = StrConv(col.Caption, VbStrConv.ProperCase)
                End If

                i += 1
            Next col

            table.Rows.InsertAt(row, 0)
        End If

        ' Widths come back cumulative and in twips, so each entry is the right edge of its column,
        ' which is what \cellx expects.
        columnWidths = CalculateRTFColumnWidths(table)

        colCount = table.Columns.Count
        rowCount = table.Rows.Count

        'add the color definitions
        If useColor Then
            ' Entry 0 of the colour table is the empty auto colour and entry 1 is black; each
            ' decoded image appends one more entry in row-major order, starting at index 2.
            tableString.Append("{\colortbl;\red0\green0\blue0;")
            For i = 0 To rowCount - 1
                For k = 0 To colCount - 1
                    If TypeOf table.Rows(i).ItemArray(k) Is Array Then
                        bytes = table.Rows(i).ItemArray(k)

                        ' A one-byte array, such as the header placeholder, adds no colour entry.
                        If bytes.Length > 1 Then
                            Using ms As New System.IO.MemoryStream(bytes)
                                Using img As Drawing.Bitmap = New Drawing.Bitmap(ms)
                                    ' The image is decoded from the stored bytes and only the
                                    ' pixel at (2,2) is sampled, so the image must be at least 3×3
                                    ' pixels.
                                    pixelColor = img.GetPixel(2, 2)
                                    tableString.Append(String.Format("\red{0}\green{1}\blue{2};", pixelColor.R.ToString(), pixelColor.G.ToString(), pixelColor.B.ToString()))
                                End Using
                            End Using
                        End If
                    End If
                Next
            Next

            tableString.Append("}")
        End If


        ' Row i refers to colour index i+1, or i+2 when there is no header row. With a header row
        ' and one image per data row, data row 1 uses index 2, the first decoded image, and the
        ' header uses index 1, which is black.
        For i = 0 To rowCount - 1
            tableString.Append("\trowd \trgaph10")
            If showHeader AndAlso i = 0 Then
                tableString.Append(_RTF_BOLD_START)
            End If

            'border-top, -left, -bottom, -right
            For k = 0 To colCount - 1
                tableString.Append(" \clbrdrt\brdrs\clbrdrl\brdrs\clbrdrb\brdrs\clbrdrr\brdrs")
                tableString.Append(String.Format("\clbghoriz\clcbpat{0}", (i + If(showHeader, 1, 2))))

                ' \cellx sets the cell's right boundary in twips; 15 twips are added to each
                ' cumulative edge as a margin.
                tableString.Append("\cellx" & (columnWidths(k) + 15).ToString())
            Next

            tableString.Append("\pard\intbl" & System.Environment.NewLine)

            For k = 0 To colCount - 1
                ' Without useColor, array cells fall through to the text branch below.
                If useColor AndAlso TypeOf table.Rows(i).ItemArray(k) Is Array Then
                    bytes = table.Rows(i).ItemArray(k)
                    If bytes.Length <= 1 Then
                        tableString.Append("")
                    Else
                        tableString.Append("{\fonttbl{\f1\froman\fcharset2 Wingdings;}}")
                        ' Writes one Wingdings glyph at size 24 in the row's colour, then switches back
                        ' to colour 0, font 0 and size 17 so the following text is unaffected.
                        tableString.Append(String.Format("\cf{0}\f1\fs24 \'6e\cf0\f0\fs17", i + If(showHeader, 1, 2)))
                    End If
                    tableString.Append("\cell ")

                Else
                    ' Backslashes are doubled so RTF reads cell text literally instead of as
                    ' control words; CStr must be able to convert the cell value.
                    tableString.Append(CStr(table.Rows(i).ItemArray(k)).Replace("\", "\\"))
                    tableString.Append("\cell ")
                End If

            Next

            tableString.Append("\row")
            ' Bold was switched on at the start of row 0, and it is switched off right after that
            ' row.
            If i = 0 Then
                tableString.Append(_RTF_BOLD_END)
            End If

        Next

        Return tableString.ToString()
    End Function

    'Gets the font id of a font defintion and appends the font to the font table.
    'If font is already appended, then this function just returns the font index.
    Public Function RTFAppendToFontTable(ByRef rtfString As String, ByVal fontDefinition As String) As Integer
        Dim insertIndex, index As Integer
        Dim header, terminator, prefix As String

        header = "{\fonttbl"
        terminator = "}}"
        prefix = "{\f"

        'test if font is already in the font table
        index = rtfString.IndexOf(fontDefinition)
        ' A single character is read just before the matched definition, so this relies on entries
        ' written as "{\fN<definition>;}" with a one-digit N; for "{\f3Arial;}", looking up
        ' "Arial" returns 3.
        If index <> -1 Then
            Return Integer.Parse(rtfString.Substring(index - 1, 1))
        Else
            'determine font table size and index for new entry
            index = rtfString.IndexOf(header)
            If index <> -1 Then
                ' The first "}}" after "{\fonttbl" is taken as the end of the table; the last
                ' "{\f" before it is the last entry, and its single digit is the highest index.
                ' For "{\fonttbl{\f0 A;}{\f1 B;}}", the index is 1 and "{\f2<definition>;}" is
                ' inserted between the two closing braces.
                insertIndex = rtfString.IndexOf(terminator, index)
                index = rtfString.LastIndexOf(prefix, insertIndex)
                index = Integer.Parse(rtfString.Substring(index + prefix.Length, 1))
                rtfString = rtfString.Insert(insertIndex + 1, String.Format("{{\f{0}{1};}}", (index + 1).ToString(), fontDefinition))
            End If
        End If

        ' Returns the new entry's index, and rtfString is updated through ByRef. If there is no
        ' font table, index stays -1 and the result is 0 with the string unchanged.
        Return index + 1
    End Function

    ''' <summary>
    ''' Produces plain text with a header line of column captions followed by one line per row,
    ''' values separated by tabs and lines ended with the platform newline, suited to clipboard or
    ''' file export.
    ''' </summary>
    Public Function BuildTableTabSeparated(ByVal table As DataTable) As String
        Dim tableString As New StringBuilder
        Dim col As DataColumn
        Dim row As DataRow
        Dim item As String
        Dim value As Object

        For Each col In table.Columns
            tableString.Append(col.Caption & ControlChars.Tab)
        Next

        ' Every value is followed by a tab, so the last character is trimmed. With zero columns,
        ' the builder is empty, Remove gets a negative start and throws.
        tableString.Remove(tableString.Length - 1, 1)
        tableString.Append(System.Environment.NewLine)

        For Each row In table.Rows
            For Each value In row.ItemArray
                ' CStr throws on DBNull, so every cell must hold a value CStr can convert.
                item = CStr(value)

                tableString.Append(item & ControlChars.Tab)
            Next

            tableString.Remove(tableString.Length - 1, 1)
            tableString.Append(System.Environment.NewLine)
        Next

        Return tableString.ToString()
    End Function

    ''' <summary>
    ''' Creates a column element inside reportXML itself, so unlike the builders above it can be
    ''' appended directly; it isn't attached anywhere, and the caller must append it under a columns
    ''' element.
    ''' </summary>
    Public Function CreateColumnNode(ByVal reportXML As System.Xml.XmlDocument, _
                    ByVal name As String, ByVal label As String, ByVal width As Integer, _
                    ByVal align As String, ByVal format As String) As System.Xml.XmlNode
        Dim columnNode As System.Xml.XmlNode

        columnNode = reportXML.CreateElement(_NAME_COLUMN)
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_NAME, name))
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_LABEL, label))
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_FORMAT_MASK, format))
        ' The subtotal type is left empty here, whereas CreateStampaTable writes "none".
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_SUBTOTAL_TYPE, ""))
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_PREFIX, ""))
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_WIDTH, width.ToString()))
        columnNode.Attributes.Append(CreateAttribute(reportXML, _ATTRIBUTE_ALIGN, align))

        Return columnNode
    End Function

    ''' <summary>
    ''' Sets the width attribute of one column of the named table, found at the path
    ''' table/columns/column.
    ''' </summary>
    Public Sub ModifyColumnWidth(ByRef reportXML As System.Xml.XmlDocument, _
            ByVal tableName As String, ByVal columnName As String, ByVal width As Integer)
        Dim columnNode As System.Xml.XmlNode

        columnNode = reportXML.SelectSingleNode("//table[@name='" & tableName & "']/columns/column[@name='" & columnName & "']")
        ' If the table or column is missing, or the column has no width attribute, the lookup
        ' returns Nothing and this line throws; there is no not-found result.
        columnNode.Attributes.GetNamedItem(_ATTRIBUTE_WIDTH).InnerText = width.ToString()

    End Sub

    ''' <summary>
    ''' Overwrites an existing attribute on the first item of this type and name inside the section.
    ''' It returns False, creating nothing, when the item or the attribute is missing.
    ''' </summary>
    Public Function SetPrintItemAttribute(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, ByVal attribute As String, _
            ByVal reportXML As System.Xml.XmlDocument, _
            ByVal value As String) As Boolean
        Dim attNode As System.Xml.XmlAttribute
        Dim succes As Boolean = False

        attNode = GetPrintItemAttribute(sectionName, itemType, name, attribute, reportXML)
        If Not attNode Is Nothing Then
            attNode.Value = value
            succes = True
        End If

        Return succes
    End Function

    ''' <summary>
    ''' Same as above, but the attribute is looked up on the child element named subItemName under
    ''' the item.
    ''' </summary>
    Public Function SetPrintItemAttribute(ByVal sectionName As String, _
             ByVal itemType As String, _
             ByVal name As String, ByVal subItemName As String, ByVal attribute As String, _
             ByVal reportXML As System.Xml.XmlDocument, _
             ByVal value As String) As Boolean
        Dim attNode As System.Xml.XmlAttribute
        Dim succes As Boolean = False

        attNode = GetPrintItemAttribute(sectionName, itemType, name, subItemName, attribute, reportXML)
        If Not attNode Is Nothing Then
            attNode.Value = value
            succes = True
        End If

        Return succes
    End Function

    ''' <summary>
    ''' Copies an attribute value into the ByRef value and returns True. When the item or attribute
    ''' is missing, it returns False and leaves value unchanged.
    ''' </summary>
    Public Function GetPrintItemAttributeValue(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, ByVal attribute As String, _
            ByVal reportXML As System.Xml.XmlDocument, _
            ByRef value As String) As Boolean
        Dim printItem As System.Xml.XmlNode
        Dim attNode As System.Xml.XmlAttribute
        Dim succes As Boolean = False

        printItem = GetPrintItem(sectionName, itemType, name, reportXML)
        If Not printItem Is Nothing Then
            attNode = printItem.Attributes(attribute)
            If Not attNode Is Nothing Then
                value = attNode.Value
                succes = True
            End If
        End If

        Return succes
    End Function

    ''' <summary>
    ''' Reads the attribute as text through the string overload and parses it only when IsNumeric
    ''' accepts it. Otherwise it returns False and leaves value unchanged.
    ''' </summary>
    Public Function GetPrintItemAttributeValue(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, ByVal attribute As String, _
            ByVal reportXML As System.Xml.XmlDocument, _
            ByRef value As Integer) As Boolean
        Dim attrValue As String = Nothing
        Dim succes As Boolean = False

        If GetPrintItemAttributeValue(sectionName, itemType, name, attribute, reportXML, attrValue) Then
            Dim parsed As Integer
            If IsNumeric(attrValue) AndAlso Integer.TryParse(attrValue, parsed) Then
                value = parsed
                succes = True
            End If
        End If

        Return succes
    End Function

    ''' <summary>
    ''' The subitem version of the string reader, built on GetPrintItemAttribute instead of
    ''' GetPrintItem.
    ''' </summary>
    Public Function GetPrintItemAttributeValue(ByVal sectionName As String, _
             ByVal itemType As String, _
             ByVal name As String, ByVal subItemName As String, ByVal attribute As String, _
             ByVal reportXML As System.Xml.XmlDocument, _
             ByRef value As String) As Boolean
        Dim attNode As System.Xml.XmlAttribute
        Dim succes As Boolean = False

        attNode = GetPrintItemAttribute(sectionName, itemType, name, subItemName, attribute, reportXML)
        If Not attNode Is Nothing Then
            value = attNode.Value
            succes = True
        End If

        Return succes
    End Function

    ''' <summary>
    ''' Integer reader for a subitem attribute, with the same IsNumeric check and the same untouched
    ''' value on failure.
    ''' </summary>
    Public Function GetPrintItemAttributeValue(ByVal sectionName As String, _
             ByVal itemType As String, _
             ByVal name As String, ByVal subItemName As String, ByVal attribute As String, _
             ByVal reportXML As System.Xml.XmlDocument, _
             ByRef value As Integer) As Boolean
        Dim attrValue As String = Nothing
        Dim succes As Boolean = False

        If GetPrintItemAttributeValue(sectionName, itemType, name, subItemName, attribute, reportXML, attrValue) Then
            Dim parsed As Integer
            If IsNumeric(attrValue) AndAlso Integer.TryParse(attrValue, parsed) Then
                value = parsed
                succes = True
            End If
        End If

        Return succes
    End Function

    ''' <summary>
    ''' Returns the live attribute node, so setting its Value changes the document directly; the Set
    ''' overloads rely on this.
    ''' </summary>
    Public Function GetPrintItemAttribute(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, ByVal attribute As String, _
            ByVal reportXML As System.Xml.XmlDocument) As System.Xml.XmlAttribute
        Dim attNode As System.Xml.XmlAttribute = Nothing
        Dim printItem As System.Xml.XmlNode

        printItem = GetPrintItem(sectionName, itemType, name, reportXML)
        If Not printItem Is Nothing Then
            attNode = printItem.Attributes(attribute)
        End If

        Return attNode
    End Function

    Public Function GetPrintItemAttribute(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, ByVal subItemName As String, ByVal attribute As String, _
            ByVal reportXML As System.Xml.XmlDocument) As System.Xml.XmlAttribute
        Dim attNode As System.Xml.XmlAttribute = Nothing
        Dim subItem As System.Xml.XmlNode

        subItem = GetPrintItem(sectionName, itemType, name, subItemName, reportXML)
        If Not subItem Is Nothing Then
            attNode = subItem.Attributes(attribute)
        End If

        Return attNode
    End Function

    ''' <summary>
    ''' Finds an item of the given element type and name at any depth under the named section.
    ''' </summary>
    Public Function GetPrintItem(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, _
            ByVal reportXML As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim printItem As System.Xml.XmlNode

        ' Names are placed inside single-quoted XPath literals, so a name containing an apostrophe
        ' cannot be matched this way; when several nodes match, SelectSingleNode returns the first
        ' in document order.
        printItem = reportXML.SelectSingleNode("//section[@name='" & sectionName & "']//" & itemType & "[@name='" & name & "']")

        Return printItem
    End Function

    Public Function GetPrintItem(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, ByVal subItemName As String, _
            ByVal reportXML As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim printSubItem As System.Xml.XmlNode

        ' subItemName is appended as a relative path step under the item, so it can name a direct
        ' child element or, with slashes, a deeper path.
        printSubItem = reportXML.SelectSingleNode("//section[@name='" & sectionName & "']//" & itemType & "[@name='" & name & "']/" & subItemName)

        Return printSubItem
    End Function


    ''' <summary>
    ''' Returns the position of the named item among all children of the section's content element,
    ''' or -1 if it isn't there.
    ''' </summary>
    Public Function GetPrintItemIndex(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, _
            ByVal reportXML As System.Xml.XmlDocument) As Integer
        Dim section As Xml.XmlNode
        Dim item As System.Xml.XmlNode
        Dim index As Integer = 0
        Dim found As Boolean

        ' The section must exist and have a content child; otherwise section is Nothing and the
        ' loop throws.
        section = reportXML.SelectSingleNode("//section[@name='" & sectionName & "']/content")
        For Each item In section.ChildNodes
            ' Every child whose element name equals itemType must carry a name attribute, or
            ' reading its Value throws.
            If item.Name.Equals(itemType) Then
                If item.Attributes(_ATTRIBUTE_NAME).Value.Equals(name) Then
                    found = True
                    Exit For
                End If
            End If
            ' The index counts every child node before the match, including items of other types,
            ' so for children [textField, table, table "b"] looking up table "b" returns 2.
            index += 1
        Next

        If found Then
            Return index
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the first section with this name anywhere in the document, or Nothing.
    ''' </summary>
    Public Function GetPrintSection(ByVal sectionName As String, _
                ByVal reportXML As System.Xml.XmlDocument) As System.Xml.XmlNode
        Return reportXML.SelectSingleNode("//section[@name='" & sectionName & "']")
    End Function

    ''' <summary>
    ''' Detaches the first matching item from its parent; nothing happens if it isn't found.
    ''' </summary>
    Public Sub RemovePrintItem(ByVal sectionName As String, _
            ByVal itemType As String, _
            ByVal name As String, _
            ByRef reportXML As System.Xml.XmlDocument)
        Dim printItem As System.Xml.XmlNode

        printItem = GetPrintItem(sectionName, itemType, name, reportXML)
        If Not printItem Is Nothing Then
            printItem.ParentNode.RemoveChild(printItem)
        End If
    End Sub

    ''' <summary>
    ''' Detaches the named section and everything under it; a missing section is ignored.
    ''' </summary>
    Public Sub RemovePrintSection(ByVal sectionName As String, _
                ByRef reportXML As System.Xml.XmlDocument)
        Dim section As Xml.XmlNode

        section = reportXML.SelectSingleNode("//section[@name='" & sectionName & "']")
        If Not section Is Nothing Then
            section.ParentNode.RemoveChild(section)
        End If
    End Sub

    ''' <summary>
    ''' Measures, for each column, the widest of its caption (in bold 8-point Tahoma) and all its
    ''' cell texts (in regular Tahoma), using the default printer's measurement graphics. Each width
    ''' is rounded up with 4 added, and widths are per column, not cumulative as in the RTF version.
    ''' </summary>
    Public Function CalculatePrintColumnWidths(ByVal table As DataTable) As Integer()
        Dim columnWidths() As Integer = New Integer(table.Columns.Count - 1) {}
        Dim width, i As Integer
        Dim printFont As New Font("Tahoma", 8)
        Dim textSize As SizeF
        Dim row As DataRow
        Dim settings As New System.Drawing.Printing.PrinterSettings
        Dim measureGraphics As Drawing.Graphics

        ' Measuring against the printer graphics makes the widths match printed output rather than
        ' the screen.
        ' Mono's PrinterSettings.CreateMeasurementGraphics is not implemented; a bitmap's graphics measure the same text.
        measureGraphics = Drawing.Graphics.FromImage(New Bitmap(1, 1))

        'sets the initial column size to the length of the header
        Dim oldFont As Font = printFont
        printFont = New Font(oldFont, FontStyle.Bold)
        oldFont.Dispose()
        ' The bold header widths are the starting minimum for each column, and the row loop below
        ' only ever widens them.
        For i = 0 To columnWidths.Length - 1
            textSize = measureGraphics.MeasureString(table.Columns.Item(i).Caption, printFont)
            columnWidths(i) = CInt(Math.Ceiling(textSize.Width)) + 4
        Next

        oldFont = printFont
        printFont = New Font(oldFont, FontStyle.Regular)
        oldFont.Dispose()
        For Each row In table.Rows
            For i = 0 To columnWidths.Length - 1
                ' CStr must be able to convert every cell; a DBNull cell makes it throw.
                textSize = measureGraphics.MeasureString(CStr(row.Item(i)), printFont)

                width = CInt(Math.Ceiling(textSize.Width)) + 4

                If width > columnWidths(i) Then
                    columnWidths(i) = width
                End If

            Next
        Next

        printFont.Dispose()
        measureGraphics.Dispose()

        Return columnWidths
    End Function


    ''' <summary>
    ''' Creates an attribute owned by reportXML, so it can be appended to elements of that same
    ''' document.
    ''' </summary>
    Private Function CreateAttribute(ByVal reportXML As System.Xml.XmlDocument, _
                ByVal name As String, _
                ByVal value As String) As System.Xml.XmlAttribute
        Dim attr As System.Xml.XmlAttribute

        attr = reportXML.CreateAttribute(name)
        attr.Value = value

        Return attr
    End Function

    ''' <summary>
    ''' Computes cumulative right edges in twips for BuildTableRTF, measuring with a RichTextBox's
    ''' default font and its screen graphics.
    ''' </summary>
    Private Function CalculateRTFColumnWidths(ByVal table As DataTable) As Integer()
        Dim columnWidths() As Integer = New Integer(table.Columns.Count) {}
        Dim width, i As Integer
        Dim bodyFont, headerFont As Font
        Dim headerInWidth As Boolean
        Dim row As DataRow
        Dim rtfControl As New RichTextBox
        Dim g As Drawing.Graphics
        Dim text As String

        g = rtfControl.CreateGraphics
        bodyFont = rtfControl.Font
        headerFont = New Font(bodyFont, FontStyle.Bold)

        ' The first row is measured in bold, since BuildTableRTF puts the header there when
        ' showHeader is set; later rows use the regular body font.
        For i = 0 To table.Columns.Count - 1
            headerInWidth = True
            For Each row In table.Rows

                If TypeOf row.ItemArray(i) Is Array Then
                    text = "C"
                Else
                    text = CStr(row.ItemArray(i))
                End If

                If headerInWidth Then
                    ' Pixels are turned into twips by dividing by DpiX and multiplying by 1440; at
                    ' 96 DPI, a 91-pixel text plus 5 gives 96 / 96 × 1440 = 1440 twips.
                    width = Math.Ceiling(((g.MeasureString(text, headerFont).Width + 5) / g.DpiX * 1440))
                    headerInWidth = False
                Else
                    width = Math.Ceiling(((g.MeasureString(text, bodyFont).Width + 5) / g.DpiX * 1440))
                End If

                If i = 0 Then
                    If width > columnWidths(i) Then
                        columnWidths(i) = width
                    End If
                Else
                    ' Each column's edge is the previous column's edge plus its widest cell. If
                    ' column 0 ends at 1440 and column 1's widest cell is 720, column 1's edge is
                    ' 2160. Because columns are processed in order, columnWidths(i - 1) is already
                    ' final here.
                    If (width + columnWidths(i - 1)) > columnWidths(i) Then
                        columnWidths(i) = width + columnWidths(i - 1)
                    End If
                End If
            Next
        Next

        headerFont.Dispose()
        g.Dispose()
        rtfControl.Dispose()

        Return columnWidths
    End Function
#End Region

End Module
