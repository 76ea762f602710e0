' Stand-in for Telerik's commercial Telerik.Web.UI controls, which no registry serves here: only what the
' documents page uses, built on ASP.NET's own controls, with full postbacks and no client-side objects.

Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class RadCodeBlock
    Inherits PlaceHolder
End Class

Public Class RadAjaxPanel
    Inherits Panel
End Class

''' <summary>
''' This RadFilter holds no expressions and renders only an empty element, unlike Telerik's, which
''' renders a filter expression editor.
''' </summary>
Public Class RadFilter
    Inherits WebControl
End Class

Public Class AjaxRequestEventArgs
    Inherits EventArgs
End Class

' Raises AjaxRequest when the page's script posts back to it: __doPostBack('RadAjaxManager1', '').
Public Class RadAjaxManager
    Inherits Control
    Implements IPostBackEventHandler

    Public Event AjaxRequest(sender As Object, e As AjaxRequestEventArgs)

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        RaiseEvent AjaxRequest(Me, New AjaxRequestEventArgs)
    End Sub
End Class

<ParseChildren(True)>
Public Class RadMenuItem
    Public Property Text As String
    Public Property Value As String
    Public Property Enabled As Boolean = True
    Public ReadOnly Property Items As New List(Of RadMenuItem)
End Class

Public Class RadMenuEventArgs
    Inherits EventArgs

    Public Property Item As RadMenuItem
End Class

' Renders every item, nested ones after their parent, as a link that posts back its place in that order.
<ParseChildren(True)>
Public Class RadMenu
    Inherits WebControl
    Implements IPostBackEventHandler

    Public ReadOnly Property Items As New List(Of RadMenuItem)
    Public Event ItemClick(sender As Object, e As RadMenuEventArgs)

    Private Shared Function AllItems(items As List(Of RadMenuItem)) As List(Of RadMenuItem)
        Dim all As New List(Of RadMenuItem)
        For Each item In items
            all.Add(item)
            all.AddRange(AllItems(item.Items))
        Next
        Return all
    End Function

    Public Function FindItemByText(text As String) As RadMenuItem
        Return AllItems(Items).Find(Function(item) item.Text = text)
    End Function

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim item = AllItems(Items)(CInt(eventArgument))
        If item.Enabled Then RaiseEvent ItemClick(Me, New RadMenuEventArgs With {.Item = item})
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        Dim all = AllItems(Items)
        For i = 0 To all.Count - 1
            If all(i).Enabled Then
                writer.Write("<a href=""{0}"">{1}</a> ", Page.ClientScript.GetPostBackClientHyperlink(Me, i.ToString()), all(i).Text)
            Else
                writer.Write("<a class=""stLink_Disabled"">{0}</a> ", all(i).Text)
            End If
        Next
    End Sub
End Class

Public Class RadComboBoxItem
    Public Property Text As String
    Public Property Value As String
End Class

Public Class RadComboBoxSelectedIndexChangedEventArgs
    Inherits EventArgs
End Class

' SelectedIndexChanged when the posted choice differs from the rendered one.
<ParseChildren(True)>
Public Class RadComboBox
    Inherits WebControl
    Implements IPostBackDataHandler

    Public ReadOnly Property Items As New List(Of RadComboBoxItem)
    Public Property AutoPostBack As Boolean
    Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

    Public Property SelectedValue As String
        Get
            Return If(ViewState("SelectedValue"), Items(0).Value)
        End Get
        Set(value As String)
            ViewState("SelectedValue") = value
        End Set
    End Property

    Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        If postCollection(postDataKey) = SelectedValue Then Return False
        SelectedValue = postCollection(postDataKey)
        Return True
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<select name=""{0}""{1}{2}>", UniqueID, If(AutoPostBack, " onchange=""this.form.submit()""", ""), If(Enabled, "", " disabled"))
        For Each item In Items
            writer.Write("<option value=""{0}""{1}>{2}</option>", item.Value, If(item.Value = SelectedValue, " selected", ""), item.Text)
        Next
        writer.Write("</select>")
    End Sub
End Class

Public Enum GridItemType
    Item
    NestedView
End Enum

Public Class GridColumn
    Public Property UniqueName As String
    Public Property HeaderText As String
    Public Property Visible As Boolean = True

    Public Overridable Sub InitializeCell(cell As TableCell, item As GridItem)
    End Sub
End Class

Public Class GridBoundColumn
    Inherits GridColumn

    Public Property DataField As String
    Public Property DataFormatString As String = "{0}"

    Public Overrides Sub InitializeCell(cell As TableCell, item As GridItem)
        cell.Text = String.Format(DataFormatString, DataBinder.Eval(item.DataItem, DataField))
    End Sub
End Class

Public Class GridTemplateColumn
    Inherits GridColumn

    <TemplateContainer(GetType(GridDataItem))>
    Public Property ItemTemplate As ITemplate

    Public Overrides Sub InitializeCell(cell As TableCell, item As GridItem)
        ItemTemplate.InstantiateIn(cell)
    End Sub
End Class

' The first column of a grid with a nested view: a button that shows or hides the row's nested view.
Public Class GridExpandColumn
    Inherits GridColumn

    Public Sub New()
        UniqueName = "ExpandColumn"
    End Sub

    Public Overrides Sub InitializeCell(cell As TableCell, item As GridItem)
        cell.Controls.Add(New LiteralControl("<a href=""#"" onclick=""var r=this.parentNode.parentNode.nextElementSibling;r.style.display=r.style.display?'':'none';return false"">+</a>"))
    End Sub
End Class

Public Class GridColumnCollection
    Inherits List(Of GridColumn)

    Public Function FindByUniqueName(uniqueName As String) As GridColumn
        Return Find(Function(column) column.UniqueName = uniqueName)
    End Function
End Class

Public Class GridItem
    Inherits TableRow
    Implements INamingContainer, IDataItemContainer

    Public Property OwnerTableView As GridTableView
    Public Property DataItem As Object Implements IDataItemContainer.DataItem
    Public Property ItemIndex As Integer Implements IDataItemContainer.DataItemIndex, IDataItemContainer.DisplayIndex
End Class

Public Class GridDataItem
    Inherits GridItem

    Default Public ReadOnly Property Item(columnUniqueName As String) As TableCell
        Get
            Return Cells(OwnerTableView.AllColumns.IndexOf(OwnerTableView.GetColumn(columnUniqueName)))
        End Get
    End Property
End Class

Public Class GridNestedViewItem
    Inherits GridItem

    Public Property ParentItem As GridDataItem
End Class

Public Class GridNeedDataSourceEventArgs
    Inherits EventArgs
End Class

Public Class GridItemEventArgs
    Inherits EventArgs

    Public Property Item As GridItem
End Class

' A header row, then for each data row a GridDataItem and, with a NestedViewTemplate, its GridNestedViewItem.
<ParseChildren(True)>
Public Class GridTableView
    Inherits Table

    Public ReadOnly Property Columns As New GridColumnCollection
    <TypeConverter(GetType(StringArrayConverter))>
    Public Property DataKeyNames As String() = {}
    Public ReadOnly Property DataKeyValues As New List(Of Hashtable)
    <TemplateContainer(GetType(GridNestedViewItem))>
    Public Property NestedViewTemplate As ITemplate
    ''' <summary>
    ''' These are plain lists that Rebind never reads, so adding sort or group expressions changes
    ''' no rows, unlike Telerik's, which sort and group the grid.
    ''' </summary>
    Public ReadOnly Property SortExpressions As New ArrayList
    Public ReadOnly Property GroupByExpressions As New ArrayList
    Private ReadOnly ExpandColumn As New GridExpandColumn

    Friend ReadOnly Property AllColumns As List(Of GridColumn)
        Get
            Dim all As New List(Of GridColumn)(Columns)
            If NestedViewTemplate IsNot Nothing Then all.Insert(0, ExpandColumn)
            Return all
        End Get
    End Property

    Public Function GetColumn(uniqueName As String) As GridColumn
        Return AllColumns.Find(Function(column) column.UniqueName = uniqueName)
    End Function

    Public Function GetItems(itemType As GridItemType) As GridItem()
        Return Rows.OfType(Of GridItem)().Where(Function(item) TypeOf item Is GridNestedViewItem = (itemType = GridItemType.NestedView)).ToArray()
    End Function

    Friend Sub AddItem(item As GridItem, ParamArray columns As GridColumn())
        item.OwnerTableView = Me
        For Each column In columns
            Dim cell As New TableCell
            item.Cells.Add(cell)
            column.InitializeCell(cell, item)
        Next
        Rows.Add(item)
        item.DataBind()
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        Dim columns = AllColumns
        For Each row As TableRow In Rows
            If TypeOf row IsNot GridNestedViewItem Then
                For i = 0 To columns.Count - 1
                    row.Cells(i).Visible = columns(i).Visible
                Next
            End If
        Next
        MyBase.RenderContents(writer)
    End Sub
End Class

Public Class GridFilterMenu
    Inherits RadMenu

    Public Sub New()
        Style("display") = "none"
        For Each name In "NoFilter Contains DoesNotContain StartsWith EndsWith EqualTo NotEqualTo GreaterThan LessThan GreaterThanOrEqualTo LessThanOrEqualTo Between NotBetween IsEmpty NotIsEmpty IsNull NotIsNull Custom".Split(" "c)
            Items.Add(New RadMenuItem With {.Text = name})
        Next
    End Sub
End Class

' Asks for its data when first needed on each request and on Rebind, so that its rows' controls exist on a postback.
<ParseChildren(True)>
Public Class RadGrid
    Inherits WebControl
    Implements INamingContainer

    Public ReadOnly Property MasterTableView As New GridTableView
    Public ReadOnly Property FilterMenu As New GridFilterMenu
    Public Property DataSource As Object
    Public Event NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs)
    Public Event ItemDataBound(sender As Object, e As GridItemEventArgs)

    Public Sub New()
        Controls.Add(FilterMenu)
        Controls.Add(MasterTableView)
    End Sub

    Public ReadOnly Property Columns As GridColumnCollection
        Get
            Return MasterTableView.Columns
        End Get
    End Property

    Public Property AllowPaging As Boolean
        Get
            Return If(ViewState("AllowPaging"), False)
        End Get
        Set(value As Boolean)
            ViewState("AllowPaging") = value
        End Set
    End Property

    Public Property PageSize As Integer
        Get
            Return If(ViewState("PageSize"), 10)
        End Get
        Set(value As Integer)
            ViewState("PageSize") = value
        End Set
    End Property

    ''' <summary>
    ''' CurrentPageIndex is a plain property, so it goes back to 0 on every request, unlike
    ''' Telerik's, which keeps the page index across postbacks.
    ''' </summary>
    Public Property CurrentPageIndex As Integer

    Public Sub Rebind()
        DataSource = Nothing
        RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)
        ChildControlsCreated = True
        Dim view = MasterTableView
        Dim columns = view.AllColumns.ToArray()
        view.Rows.Clear()
        view.DataKeyValues.Clear()
        Dim header As New TableHeaderRow
        For Each column In columns
            header.Cells.Add(New TableHeaderCell With {.Text = column.HeaderText})
        Next
        view.Rows.Add(header)
        Dim data = CType(If(TypeOf DataSource Is DataTable, DataSource.DefaultView, If(DataSource, New Object() {})), IEnumerable).Cast(Of Object)()
        If AllowPaging Then data = data.Skip(CurrentPageIndex * PageSize).Take(PageSize)
        Dim index = 0
        For Each dataItem In data
            Dim keys As New Hashtable
            For Each name In view.DataKeyNames
                keys(name) = DataBinder.Eval(dataItem, name)
            Next
            view.DataKeyValues.Add(keys)
            Dim item As New GridDataItem With {.ID = "i" & index, .ItemIndex = index, .DataItem = dataItem}
            view.AddItem(item, columns)
            RaiseEvent ItemDataBound(Me, New GridItemEventArgs With {.Item = item})
            If view.NestedViewTemplate IsNot Nothing Then
                Dim nested As New GridNestedViewItem With {.ID = "n" & index, .ItemIndex = index, .DataItem = dataItem, .ParentItem = item}
                nested.Style("display") = "none"
                nested.Cells.Add(New TableCell With {.ColumnSpan = columns.Length})
                view.NestedViewTemplate.InstantiateIn(nested.Cells(0))
                view.AddItem(nested)
            End If
            index += 1
        Next
    End Sub

    Protected Overrides Sub CreateChildControls()
        Rebind()
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        EnsureChildControls()
        MyBase.OnPreRender(e)
    End Sub
End Class
