' Stands in for DevExpress XtraGrid (GridControl, GridView, GridColumn; not served here), built on
' a WinForms DataGridView: the view shows its visible columns in VisibleIndex order under their
' captions and display formats, and one row per item of the control's DataSource, read by each
' column's FieldName and sorted by the view's SortInfo.

Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base

Namespace XtraGrid

    Public Class GridControl : Inherits DataGridView

        Private m_DataSource As Object

        Public Sub New()
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End Sub

        Public Property MainView As BaseView

        Public ReadOnly Property ViewCollection As New List(Of BaseView)

        ''' <summary>
        ''' The list of items the main view shows; setting it refreshes the view.
        ''' </summary>
        Public Shadows Property DataSource As Object
            Get
                Return m_DataSource
            End Get
            Set(value As Object)
                m_DataSource = value
                If MainView IsNot Nothing Then MainView.RefreshData()
            End Set
        End Property

    End Class

    Namespace Columns

        Public Class GridColumn
            Public Property Name As String
            Public Property Caption As String = ""
            Public Property FieldName As String = ""
            Public Property Visible As Boolean
            Public Property VisibleIndex As Integer = -1
            Public Property UnboundType As Data.UnboundColumnType = Data.UnboundColumnType.Bound
            Public ReadOnly Property DisplayFormat As New FormatInfo
        End Class

        Public Class GridColumnSortInfo
            Public Sub New(Column As GridColumn, SortOrder As Data.ColumnSortOrder)
                Me.Column = Column
                Me.SortOrder = SortOrder
            End Sub

            Public ReadOnly Property Column As GridColumn
            Public ReadOnly Property SortOrder As Data.ColumnSortOrder
        End Class

    End Namespace

    Namespace Views.Base

        Public MustInherit Class BaseView : Inherits Component : Implements ISupportInitialize
            Public Property Name As String
            Public Property GridControl As GridControl

            Public MustOverride Sub RefreshData()

            ''' <summary>
            ''' BeginInit does nothing in this stub, so a DataSource set before EndInit rebuilds the
            ''' grid at once. XtraGrid's BeginInit holds such updates back until EndInit.
            ''' </summary>
            Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            End Sub

            ''' <summary>
            ''' The end of the designer's setup shows the columns.
            ''' </summary>
            Public Sub EndInit() Implements ISupportInitialize.EndInit
                RefreshData()
            End Sub
        End Class

    End Namespace

    Namespace Views.Grid

        Public Class GridOptionsBehavior
            Public Property AllowAddRows As DefaultBoolean = DefaultBoolean.Default
            Public Property AllowDeleteRows As DefaultBoolean = DefaultBoolean.Default
            Public Property Editable As Boolean = True
        End Class

        Public Class GridOptionsCustomization
            Public Property AllowGroup As Boolean = True
        End Class

        Public Class GridOptionsView
            Public Property ShowGroupPanel As Boolean = True
        End Class

        Public Class GridView : Inherits BaseView

            Public ReadOnly Property Columns As New List(Of GridColumn)
            Public ReadOnly Property SortInfo As New List(Of GridColumnSortInfo)
            Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
            Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
            Public ReadOnly Property OptionsView As New GridOptionsView

            ''' <summary>
            ''' Rebuilds the grid's columns and rows from the columns and the control's DataSource.
            ''' </summary>
            Public Overrides Sub RefreshData()
                Dim grid As GridControl = GridControl
                If grid Is Nothing Then Return

                grid.ReadOnly = Not OptionsBehavior.Editable
                grid.AllowUserToAddRows = OptionsBehavior.AllowAddRows <> DefaultBoolean.False
                grid.AllowUserToDeleteRows = OptionsBehavior.AllowDeleteRows <> DefaultBoolean.False
                grid.Rows.Clear()
                grid.Columns.Clear()

                Dim shown As List(Of GridColumn) = Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
                For Each col As GridColumn In shown
                    Dim gridCol As New DataGridViewTextBoxColumn With {.Name = col.Name, .HeaderText = col.Caption}
                    ' The FormatString is applied whatever DisplayFormat.FormatType says, even
                    ' None. In XtraGrid, a FormatType of None leaves the FormatString unused.
                    gridCol.DefaultCellStyle.Format = col.DisplayFormat.FormatString
                    grid.Columns.Add(gridCol)
                Next

                Dim items As IEnumerable = TryCast(grid.DataSource, IEnumerable)
                If items Is Nothing Then Return

                Dim rows As IEnumerable(Of Object) = items.Cast(Of Object)()
                Dim sorted As IOrderedEnumerable(Of Object) = Nothing
                For Each sort As GridColumnSortInfo In SortInfo.Where(Function(s) s.SortOrder <> Data.ColumnSortOrder.None)
                    Dim field As String = sort.Column.FieldName
                    Dim key As Func(Of Object, Object) = Function(item) FieldValue(item, field)
                    Dim descending As Boolean = sort.SortOrder = Data.ColumnSortOrder.Descending
                    If sorted Is Nothing Then
                        sorted = If(descending, rows.OrderByDescending(key, Comparer(Of Object).Default), rows.OrderBy(key, Comparer(Of Object).Default))
                    Else
                        sorted = If(descending, sorted.ThenByDescending(key, Comparer(Of Object).Default), sorted.ThenBy(key, Comparer(Of Object).Default))
                    End If
                Next
                If sorted IsNot Nothing Then rows = sorted

                For Each item As Object In rows
                    ' Every column, unbound ones too, is filled from the item's property named
                    ' FieldName, since UnboundType is never read here. XtraGrid gets the values of
                    ' unbound columns from the view's CustomUnboundColumnData event.
                    grid.Rows.Add(shown.Select(Function(c) FieldValue(item, c.FieldName)).ToArray())
                Next
            End Sub

            ''' <summary>
            ''' The value of the item's property named FieldName; Nothing where the item has none.
            ''' </summary>
            Private Shared Function FieldValue(item As Object, FieldName As String) As Object
                Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(item).Find(FieldName, False)
                Return If(prop Is Nothing, Nothing, prop.GetValue(item))
            End Function

        End Class

    End Namespace

End Namespace
