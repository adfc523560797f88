Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web
Imports System.Collections.Generic

<Assembly: WebResource("MyCustomControls.AutoFilterGridView.js", "text/javascript")>

<ToolboxData("<{0}:AutoFilterGridView runat=""server""></{0}:AutoFilterGridView>")> _
Public Class AutoFilterGridView
    Inherits GridView

    ''' <summary>
    ''' One filter input's description, serialized with LosFormatter into view state after data
    ''' binding and read back on postback to build filter expressions.
    ''' </summary>
    <Serializable()> _
    Private Class FilterInfo
        ''' <summary>
        ''' Form field name of the input, which is also its element id; used to read the posted
        ''' value from Page.Request.
        ''' </summary>
        Public Name As String
        ''' <summary>
        ''' Hint text of the input; a posted value equal to it is ignored, as if blank.
        ''' </summary>
        Public PlaceHolder As String
        Public DataFieldType As Type
        Public DataFieldName As String
        ''' <summary>
        ''' Comparison text placed between the field name and the value: "=", "&gt;=", "&lt;=" or
        ''' "LIKE".
        ''' </summary>
        Public [Operator] As String
    End Class
    ''' <summary>
    ''' Filled during DataBound while the filter row is built, then replaced on postback by the
    ''' deserialized list.
    ''' </summary>
    Private Filters As New List(Of FilterInfo)

    <DefaultValue(False)> _
    <Description("Add filters the gridview.")> _
    <Category("Behavior")> _
    Public Property IncludeFilters() As Boolean
        Get
            ' An unset entry converts to an empty string, so the property falls back to False; a
            ' stored Boolean converts to "True" or "False".
            Dim s As String = CStr(ViewState("IncludeFilters"))
            If String.IsNullOrEmpty(s) Then
                Return False
            End If
            Return DirectCast(ViewState("IncludeFilters"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ViewState("IncludeFilters") = value
        End Set
    End Property
    <Description("Add filter button to which column position (0=first empty)?")> _
     <Category("Behavior")> _
     <DefaultValue(-1)> _
    Public Property FilterButtonsColumnIndex() As Integer
        Get
            ' Returns 0 when nothing was stored. The value is compared with a 1-based column
            ' position in AddFilterHeader, so 0 never matches a column directly and instead
            ' selects the first visible column that gets no filter input.
            Dim i As String = CStr(ViewState("FilterButtonsColumnIndex"))
            If String.IsNullOrEmpty(i) Then
                Return 0
            End If
            Return DirectCast(ViewState("FilterButtonsColumnIndex"), Integer)
        End Get
        Set(ByVal value As Integer)
            ViewState("FilterButtonsColumnIndex") = value
        End Set
    End Property
    <Description("Basic client validation on filters")> _
     <Category("Behavior")> _
     <DefaultValue(True)> _
    Public Property ClientValidateFilters() As Boolean
        Get
            ' Unset means validation is on.
            Dim c As String = CStr(ViewState("ClientValidateFilters"))
            If String.IsNullOrEmpty(c) Then
                Return True
            End If
            Return DirectCast(ViewState("ClientValidateFilters"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ViewState("ClientValidateFilters") = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

        Dim strScript As String = "MyCustomControls.AutoFilterGridView.js"
        Dim cs As ClientScriptManager = Page.ClientScript

        ' Emits a script reference to the embedded resource, which supplies the ValidateAutoFilter
        ' and ClearAllFilters functions called from the generated markup.
        cs.RegisterClientScriptResource(GetType(AutoFilterGridView), strScript)
    End Sub

    ''' <summary>
    ''' After the grid binds, the filter row is inserted and the filter list is saved to view state;
    ''' the saved list is what FilterTheData reads on the next postback.
    ''' </summary>
    Private Sub AutoFilterGridView_DataBound(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DataBound
        If Not IncludeFilters Then
            Return
        End If
        ' Controls(0) is the child table the grid creates when binding; without it no row is
        ' added. If the header cannot be built, the previous saved filter list is left untouched.
        If Me.Controls.Count > 0 Then
            If Not AddFilterHeader() Then
                Return
            End If
        End If
        Using sw = New IO.StringWriter()
            Dim formatter = New LosFormatter
            formatter.Serialize(sw, Filters)
            ViewState("CustomGridFilters") = sw.GetStringBuilder.ToString
        End Using
    End Sub
    ''' <summary>
    ''' Builds a standalone filter header cell for one field with the same inputs and class that
    ''' AddFilterHeader gives each bound column.
    ''' </summary>
    Private Function MakeFilterCell(ByVal DataFieldName As String, ByVal DataType As Type, ByVal BoundFieldType As Type) As TableHeaderCell
        Using tc As New TableHeaderCell
            AddFilterControls(tc, DataType, DataFieldName, BoundFieldType)
            tc.CssClass = "filterHeader"
            Return tc
        End Using
    End Function
    Private Function AddFilterHeader() As Boolean
        ' The grid's rendering table; the new row is inserted at position 0, above the normal
        ' header row.
        Dim t As Table = Controls(0)
        ' A header-type row with data item index -1, so it is not tied to any data item.
        Dim gvr As New GridViewRow(0, -1, DataControlRowType.Header, DataControlRowState.Normal)
        Dim added As Boolean = False
        Dim ctr As Integer
        Dim col As DataControlField
        Dim cols As DataColumnCollection
        ' Cleared so that each bind records only the inputs it renders.
        Filters.Clear()
        ' Column types come from a DataTable assigned to DataSource, or from a SqlDataSource by
        ' running its Select and reading the DataView's table. Any other source returns False and
        ' no filter row is built.
        If (Not IsNothing(Me.DataSource) AndAlso DataSource.GetType Is GetType(System.Data.DataTable)) Then
            cols = CType(Me.DataSource, System.Data.DataTable).Columns
        ElseIf (Not IsNothing(Me.DataSourceObject) AndAlso DataSourceObject.GetType Is GetType(SqlDataSource)) Then
            cols = CType(CType(Me.DataSourceObject, System.Web.UI.WebControls.SqlDataSource).Select(Web.UI.DataSourceSelectArguments.Empty), Data.DataView).Table.Columns
        Else
            Return False
        End If
        ' ctr is 1-based to match FilterButtonsColumnIndex; each visible column adds exactly one
        ' cell, so the filter row lines up with the header.
        For ctr = 1 To Me.Columns.Count
            col = Columns(ctr - 1)
            ' A column gets filter inputs when it is a visible, shown-header BoundField
            ' (CheckBoxField included) with a DataField, and is not the chosen button column. The
            ' DataField must exist in cols, because its DataType picks the input kind.
            If FilterButtonsColumnIndex <> ctr AndAlso col.ShowHeader AndAlso col.Visible AndAlso
                GetType(System.Web.UI.WebControls.BoundField).IsAssignableFrom(col.GetType) _
                AndAlso Not String.IsNullOrEmpty(CType(Me.Columns(ctr - 1), BoundField).DataField) Then
                Using c As New TableHeaderCell
                    AddFilterControls(c, cols(CType(Me.Columns(ctr - 1), BoundField).DataField).DataType, CType(Me.Columns(ctr - 1), BoundField).DataField, col.GetType)
                    c.CssClass = "filterHeader"
                    gvr.Cells.Add(c)
                End Using
            ElseIf FilterButtonsColumnIndex = ctr OrElse (FilterButtonsColumnIndex = 0 AndAlso col.Visible) And Not added Then
                ' Button cell
                Using c As New TableHeaderCell
                    c.CssClass = "filterButtons"
                    'Filter
                    With c.Controls
                        Dim b As New Button()
                        b.ID = "btnApplyFilters"
                        ' The ApplyFilters and ClearFilters commands only trigger a postback; the
                        ' filtering itself happens in Page_Load.
                        b.CommandName = "ApplyFilters"
                        b.Text = "Filter"
                        b.CssClass = "filterButton"
                        .Add(b)


                        ' Clear filters
                        Using b2 As New Button()
                            b2.ID = "btnClearFilters"
                            b2.CommandName = "ClearFilters"
                            b2.Text = "Clear"
                            b2.CssClass = "filterButton"
                            ' Runs client-side before the postback so the inputs are blank when
                            ' posted, leaving no active filters.
                            b2.Attributes.Add("onclick", "ClearAllFilters()")
                            c.Controls.Add(b2)
                        End Using

                        gvr.Cells.Add(c)
                    End With
                End Using
                added = True
            Else
                ' Hidden columns render no cell, so none is added for them.
                If col.Visible Then
                    'Empty cell
                    gvr.Cells.Add(New TableHeaderCell)
                End If
            End If
        Next
        t.Rows.AddAt(0, gvr)
        Return True
    End Function
    ''' <summary>
    ''' Chooses the input kind from the field's type code and records one FilterInfo per input. Each
    ''' input's value is set back from the posted form, so entered filters survive the postback.
    ''' </summary>
    Private Sub AddFilterControls(ByRef hc As TableHeaderCell, ByVal DataFieldType As Type, ByVal DataFieldName As String, ByVal BoundFieldType As Type)
        Select Case Type.GetTypeCode(DataFieldType)
            Case System.TypeCode.Boolean
                ' A CheckBoxField gets a tri-state checkbox. data-indeterminate is "True" when
                ' nothing was posted for it. checked is added only when the posted value is "true"
                ' in any case.
                If BoundFieldType Is GetType(System.Web.UI.WebControls.CheckBoxField) Then
                    Using input As New HtmlGenericControl("input")
                        input.Attributes.Add("id", "filter1_" & DataFieldName)
                        input.Attributes.Add("name", input.Attributes("id"))
                        input.Attributes.Add("type", "checkbox")
                        input.Attributes.Add("data-indeterminate", CStr(String.IsNullOrEmpty(If(Page.Request(input.Attributes("name")), String.Empty))))
                        If String.Compare(If(Page.Request(input.Attributes("name")), String.Empty), "True", True) = 0 Then
                            input.Attributes.Add("checked", CStr(String.Compare(If(Page.Request(input.Attributes("name")), String.Empty), "True", True) = 0))
                        End If

                        input.Attributes.Add("class", "autoFilter tri " & DataFieldType.Name.ToLower)
                        hc.Controls.Add(input)
                        Filters.Add(New FilterInfo With {.Name = input.Attributes("name"), .DataFieldType = DataFieldType, .DataFieldName = DataFieldName, .Operator = "="})
                    End Using
                Else
                    ' Other Boolean columns get a select with blank, false and true; the option
                    ' whose value equals the posted value is marked selected, and a missing value
                    ' selects the blank option.
                    Using sel As New HtmlGenericControl("select")
                        sel.Attributes.Add("id", "filter1_" & DataFieldName)
                        sel.Attributes.Add("name", sel.Attributes("id"))
                        Using opt1 As New HtmlGenericControl("option")
                            opt1.Attributes.Add("value", "")
                            opt1.InnerText = ""
                            If If(Page.Request(sel.Attributes("name")), String.Empty) = opt1.Attributes("value") Then
                                opt1.Attributes.Add("selected", "selected")
                            End If
                            sel.Controls.Add(opt1)
                        End Using
                        Using opt2 As New HtmlGenericControl("option")
                            opt2.Attributes.Add("value", "false")
                            opt2.InnerText = "False"
                            If If(Page.Request(sel.Attributes("name")), String.Empty) = opt2.Attributes("value") Then
                                opt2.Attributes.Add("selected", "selected")
                            End If
                            sel.Controls.Add(opt2)
                        End Using
                        Using opt3 As New HtmlGenericControl("option")
                            opt3.Attributes.Add("value", "true")
                            opt3.InnerText = "True"
                            If If(Page.Request(sel.Attributes("name")), String.Empty) = opt3.Attributes("value") Then
                                opt3.Attributes.Add("selected", "selected")
                            End If
                            sel.Controls.Add(opt3)
                        End Using
                        sel.Attributes.Add("class", "autoFilter " & DataFieldType.Name.ToLower)
                        hc.Controls.Add(sel)
                        Filters.Add(New FilterInfo With {.Name = sel.Attributes("name"), .DataFieldType = DataFieldType, .DataFieldName = DataFieldName, .Operator = "="})
                    End Using
                End If
            ' Numeric fields get two inputs. For a Decimal field Price and i = 1: id
            ' filter1_Price, placeholder "min", operator minmax(2) = ">=", class "autoFilter
            ' minValue numericValue decimal". For i = 2: filter2_Price, "max", "<=".
            Case System.TypeCode.Byte, System.TypeCode.Decimal, System.TypeCode.Double, System.TypeCode.Int16, System.TypeCode.Int32, System.TypeCode.Int64, System.TypeCode.SByte, System.TypeCode.Single, System.TypeCode.UInt16, System.TypeCode.UInt32, System.TypeCode.UInt64
                Dim minmax() As String = {"min", "max", ">=", "<="}
                For i As Integer = 1 To 2
                    Using ictl As New HtmlGenericControl("input")
                        ' min//max
                        ictl.Attributes.Add("id", "filter" & i.ToString & "_" & DataFieldName)
                        ictl.Attributes.Add("name", ictl.Attributes("id"))
                        ictl.Attributes.Add("placeholder", minmax(i - 1))
                        ' Byte fields allow 4 characters, other numerics 20.
                        If Type.GetTypeCode(DataFieldType) = System.TypeCode.Byte Then
                            ictl.Attributes.Add("maxlength", 4)
                        Else
                            ictl.Attributes.Add("maxlength", 20)
                        End If
                        ictl.Attributes.Add("class", "autoFilter " & minmax(i - 1) & "Value numericValue " & DataFieldType.Name.ToLower)

                        If ClientValidateFilters Then
                            Select Case Type.GetTypeCode(DataFieldType)
                                ' Signed integers accept an optional sign and digits, unsigned
                                ' types digits only, and floating types an optional fractional
                                ' part; every pattern also accepts blank.
                                Case System.TypeCode.Byte, System.TypeCode.Int16, System.TypeCode.Int32, System.TypeCode.Int64, System.TypeCode.SByte
                                    'validate digit or blank
                                    ictl.Attributes.Add("onblur", "ValidateAutoFilter(this,/^([\-+]?\d+)?$/)")
                                Case System.TypeCode.UInt16, System.TypeCode.UInt32, System.TypeCode.UInt64
                                    'validate unsigned digit or blank
                                    ictl.Attributes.Add("onblur", "ValidateAutoFilter(this,/^(\d+)?$/)")
                                Case System.TypeCode.Single, System.TypeCode.Double, System.TypeCode.Decimal
                                    ictl.Attributes.Add("onblur", "ValidateAutoFilter(this,/^([-+]?[0-9]*\.?[0-9]+)?$/)")
                            End Select
                        End If
                        ictl.Attributes.Add("value", If(Page.Request(ictl.Attributes("id")), String.Empty))
                        hc.Controls.Add(ictl)
                        Filters.Add(New FilterInfo With {.Name = ictl.Attributes("id"), .DataFieldType = DataFieldType, .DataFieldName = DataFieldName, .Operator = minmax(i + 1), .PlaceHolder = ictl.Attributes("placeholder")})
                    End Using
                Next
            ' Dates use the same min/max pair as numbers; the filter2_ prefix marks the upper
            ' bound, which FilterTheData extends to the end of the day.
            Case System.TypeCode.DateTime
                Dim minmax() As String = {"min", "max", ">=", "<="}
                For i As Integer = 1 To 2
                    Using ctl As New HtmlGenericControl("input")
                        ' min//max
                        ctl.Attributes.Add("id", "filter" & i.ToString & "_" & DataFieldName)
                        ctl.Attributes.Add("name", ctl.Attributes("id"))
                        ctl.Attributes.Add("placeholder", minmax(i - 1))
                        ctl.Attributes.Add("maxlength", 22)
                        ctl.Attributes.Add("class", "autoFilter " & minmax(i - 1) & "Value " & DataFieldType.Name.ToLower)

                        If ClientValidateFilters Then
                            'validate date format mm/dd/yyyy or blank
                            ctl.Attributes.Add("onblur", "ValidateAutoFilter(this, /^((0?[1-9]|1[012])[- /.](0?[1-9]|[12][0-9]|3[01])[- /.](19|20)[0-9]{2}( ((2[0-3]|[0-1]?[0-9]):[0-5][0-9](:[0-5][0-9])?|(1[0-2]|[1-9]):[0-5][0-9](:[0-5][0-9])?( (am|pm))?))?)?$/i)")
                        End If
                        ctl.Attributes.Add("value", If(Page.Request(ctl.Attributes("id")), String.Empty))
                        hc.Controls.Add(ctl)
                        Filters.Add(New FilterInfo With {.Name = ctl.Attributes("id"), .DataFieldType = DataFieldType, .DataFieldName = DataFieldName, .Operator = minmax(i + 1), .PlaceHolder = ctl.Attributes("placeholder")})
                    End Using
                Next
            ' Any other type, including strings and Char, gets a single contains input with the
            ' LIKE operator; Char allows one character.
            Case Else
                Using Ctl As New HtmlGenericControl("input")
                    ' contains
                    Ctl.Attributes.Add("name", "filter_" & DataFieldName)
                    Ctl.Attributes.Add("id", "filter_" & DataFieldName)
                    Ctl.Attributes.Add("placeholder", "contains")

                    If DataFieldType.Name = "Char" Then
                        Ctl.Attributes.Add("maxlength", 1)
                    Else
                        Ctl.Attributes.Add("maxlength", 255)
                    End If
                    Ctl.Attributes.Add("class", "autoFilter textValue " & DataFieldType.Name.ToLower)
                    Ctl.Attributes.Add("value", If(Page.Request(Ctl.Attributes("id")), String.Empty))
                    hc.Controls.Add(Ctl)
                    Filters.Add(New FilterInfo With {.Name = Ctl.Attributes("id"), .DataFieldType = DataFieldType, .DataFieldName = DataFieldName, .Operator = "LIKE", .PlaceHolder = Ctl.Attributes("placeholder")})
                End Using
        End Select
    End Sub


    ''' <summary>
    ''' Rebuilds the filter list saved at the last bind and turns each non-blank posted value into a
    ''' parameter and a matching expression. The "{n}" placeholders index FilterParameters, so each
    ''' expression is added right after its parameter. The joined expression filters the
    ''' SqlDataSource, or becomes the RowFilter of a DataTable source, before the grid rebinds.
    ''' </summary>
    Private Sub FilterTheData()
        Dim ls As New System.Web.UI.LosFormatter
        ' If the stored list deserializes to Nothing, an empty list is used and no filters apply.
        Filters = If(DirectCast(ls.Deserialize(CStr(ViewState("CustomGridFilters"))), List(Of FilterInfo)), New List(Of FilterInfo))
        ' When the source is not a SqlDataSource, a new one only holds the parameters and the
        ' formatted expression.
        Using ds As SqlDataSource = If(TryCast(DataSourceObject, SqlDataSource), New SqlDataSource)
            Dim FilterExpressions As New List(Of String)
            With ds
                .FilterParameters.Clear()
                For Each f As FilterInfo In Filters
                    ' Blank values and values equal to the placeholder are skipped.
                    If String.IsNullOrEmpty(If(Page.Request(f.Name), String.Empty)) OrElse _
                       Page.Request(f.Name) = If(f.PlaceHolder, String.Empty) Then
                        Continue For
                    End If

                    Dim fp As New Parameter(f.Name)
                    With fp
                        .Type = Type.GetTypeCode(f.DataFieldType)
                        Try
                            ' Converts with the invariant culture; text that does not convert or
                            ' overflows the type skips only that filter.
                            .DefaultValue = Convert.ToString(Convert.ChangeType(Page.Request(f.Name), .Type, System.Globalization.CultureInfo.InvariantCulture))
                        Catch ex As FormatException
                            Continue For
                        Catch ex As OverflowException
                            Continue For
                        End Try
                        ' A date-only upper bound means that whole day: midnight of day D plus one
                        ' day minus one second gives 23:59:59 on D, so rows later that day still
                        ' pass "<=". Values with a time are used as entered.
                        If .Type = TypeCode.DateTime AndAlso _
                        System.Text.RegularExpressions.Regex.IsMatch(f.Name, "^filter2_") AndAlso _
                        System.Text.RegularExpressions.Regex.IsMatch(Page.Request(f.Name), "^((0?[1-9]|1[012])[- /.](0?[1-9]|[12][0-9]|3[01])[- /.](19|20)[0-9]{2})?$") Then
                            .DefaultValue = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, DateTime.Parse(.DefaultValue)))
                        End If
                    End With
                    .FilterParameters.Add(fp)
                    Select Case Type.GetTypeCode(f.DataFieldType)
                        Case System.TypeCode.Boolean
                            ' Example: "Active= '{0}'", the Boolean value quoted as text.
                            FilterExpressions.Add(f.DataFieldName & f.Operator & " '{" & (.FilterParameters.Count - 1).ToString & "}'")

                        Case System.TypeCode.Byte, System.TypeCode.Decimal, System.TypeCode.Double, System.TypeCode.Int16, System.TypeCode.Int32, System.TypeCode.Int64, System.TypeCode.SByte, System.TypeCode.Single, System.TypeCode.UInt16, System.TypeCode.UInt32, System.TypeCode.UInt64
                            FilterExpressions.Add(f.DataFieldName & f.Operator & "{" & (.FilterParameters.Count - 1).ToString & "}")

                        Case System.TypeCode.DateTime
                            ' The # delimiters mark a date literal in the filter syntax, e.g.
                            ' "Shipped>=#{2}#".
                            FilterExpressions.Add(f.DataFieldName & f.Operator & "#{" & (.FilterParameters.Count - 1).ToString & "}#")

                        Case Else
                            ' Quotes are doubled and each of [ ] * % is wrapped in brackets, so
                            ' "50%" becomes "50[%]" and "O'Neil" becomes "O''Neil", matched
                            ' literally inside '%...%'.
                            fp.DefaultValue = System.Text.RegularExpressions.Regex.Replace(fp.DefaultValue.Replace("'", "''"), "[\[\]*%]", "[$0]")
                            FilterExpressions.Add(f.DataFieldName & " " & f.Operator & " '%{" & (.FilterParameters.Count - 1).ToString & "}%'")
                    End Select
                Next
                ' All active filters must hold; with none, the expression is empty.
                .FilterExpression = String.Join(" AND ", FilterExpressions.ToArray)
                .DataBind()
                If TypeOf DataSource Is System.Data.DataTable Then
                    ' A DataTable source is filtered by formatting the same expression with the
                    ' parameter values in collection order, matching the {n} indexes.
                    CType(DataSource, System.Data.DataTable).DefaultView.RowFilter = String.Format(System.Globalization.CultureInfo.InvariantCulture, .FilterExpression, .FilterParameters.GetValues(Context, Me).Values.Cast(Of Object).ToArray)
                End If
            End With
            ' Rebinding raises DataBound again, which rebuilds the filter row from the posted
            ' values and saves the list for the next postback.
            DataBind()
        End Using

    End Sub

    ''' <summary>
    ''' Filters apply only on postback with IncludeFilters on; the first request shows unfiltered
    ''' data.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IncludeFilters AndAlso Page.IsPostBack Then
            FilterTheData()
        End If
    End Sub
End Class
