' Stand-in for the TrueView framework: the workbench window and the styling of its grid rows.
Namespace UI

    ''' <summary>
    ''' An item that styles its own row, and each member's cell, in a grid.
    ''' </summary>
    Public Interface IStylable
        Sub ApplyStyle(ByVal entityStyle As IStyleArgs)
        Sub ApplyStyle(ByVal memberName As String, ByVal memberStyle As IStyleArgs)
    End Interface

    Public Interface IStyleArgs
        Property BackColor() As Color
        Property ToolTipText() As String
    End Interface

    ''' <summary>
    ''' Styles one grid cell while it is formatted.
    ''' </summary>
    Friend Class CellStyleArgs
        Implements IStyleArgs
        Private ReadOnly m_cell As DataGridViewCell
        Private ReadOnly m_style As DataGridViewCellStyle

        Friend Sub New(ByVal cell As DataGridViewCell, ByVal style As DataGridViewCellStyle)
            m_cell = cell
            m_style = style
        End Sub

        Public Property BackColor() As Color Implements IStyleArgs.BackColor
            Get
                Return m_style.BackColor
            End Get
            Set(ByVal value As Color)
                m_style.BackColor = value
            End Set
        End Property

        Public Property ToolTipText() As String Implements IStyleArgs.ToolTipText
            Get
                Return m_cell.ToolTipText
            End Get
            Set(ByVal value As String)
                If m_cell.ToolTipText <> value Then m_cell.ToolTipText = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The main window: the explorable entities; for the selected one its properties, a button for
    ''' each of its actions and a grid for each of its lists.
    ''' </summary>
    Public Class Workbench
        Inherits Form
        Private ReadOnly m_entities As New ListBox
        Private ReadOnly m_properties As New PropertyGrid
        Private ReadOnly m_actions As New FlowLayoutPanel
        Private ReadOnly m_lists As New TableLayoutPanel
        Private m_entity As Object

        Friend Sub New(ByVal entities As List(Of Object))
            Text = "TrueView Workbench"
            Size = New Size(1280, 800)
            m_lists.Dock = DockStyle.Fill
            m_actions.Dock = DockStyle.Top
            m_actions.AutoSize = True
            m_properties.Dock = DockStyle.Left
            m_properties.Width = 400
            m_entities.Dock = DockStyle.Left
            m_entities.DisplayMember = "Summary"
            Controls.AddRange(New Control() {m_lists, m_actions, m_properties, m_entities})
            AddHandler m_entities.SelectedIndexChanged, AddressOf showEntity
            AddHandler m_properties.PropertyValueChanged, AddressOf refreshLists
            m_entities.Items.AddRange(entities.ToArray())
            If m_entities.Items.Count > 0 Then m_entities.SelectedIndex = 0
        End Sub

        ''' <summary>
        ''' A button for each public parameterless Sub that the entity's class declares, and a grid
        ''' for each public list property.
        ''' </summary>
        Private Sub showEntity(ByVal sender As Object, ByVal e As EventArgs)
            m_entity = m_entities.SelectedItem
            m_properties.SelectedObject = m_entity
            m_actions.Controls.Clear()
            m_lists.Controls.Clear()
            m_lists.RowStyles.Clear()
            For Each method As MethodInfo In m_entity.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
                If method.ReturnType Is GetType(Void) AndAlso method.GetParameters().Length = 0 AndAlso Not method.IsSpecialName Then
                    Dim button As New Button With {.Text = method.Name, .Tag = method, .AutoSize = True}
                    AddHandler button.Click, AddressOf runAction
                    m_actions.Controls.Add(button)
                End If
            Next
            For Each info As PropertyInfo In m_entity.GetType().GetProperties()
                If GetType(Collections.IList).IsAssignableFrom(info.PropertyType) Then
                    Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .Tag = info, .AllowUserToAddRows = False}
                    AddHandler grid.CellFormatting, AddressOf styleCell
                    AddHandler grid.CellEndEdit, Sub() BeginInvoke(New MethodInvoker(AddressOf refreshLists))
                    Dim box As New GroupBox With {.Text = info.Name, .Dock = DockStyle.Fill}
                    box.Controls.Add(grid)
                    m_lists.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                    m_lists.Controls.Add(box)
                End If
            Next
            refreshLists()
        End Sub

        Private Sub runAction(ByVal sender As Object, ByVal e As EventArgs)
            Try
                DirectCast(DirectCast(sender, Button).Tag, MethodInfo).Invoke(m_entity, Nothing)
            Catch ex As TargetInvocationException
                MessageBox.Show(Me, ex.InnerException.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            refreshLists()
        End Sub

        Private Sub refreshLists()
            m_properties.Refresh()
            For Each box As Control In m_lists.Controls
                Dim grid As DataGridView = DirectCast(box.Controls(0), DataGridView)
                grid.DataSource = Nothing
                grid.DataSource = New BindingSource(DirectCast(grid.Tag, PropertyInfo).GetValue(m_entity, Nothing), "")
            Next
        End Sub

        Private Sub styleCell(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            Dim grid As DataGridView = DirectCast(sender, DataGridView)
            If e.RowIndex < 0 Then Return
            Dim item As IStylable = TryCast(grid.Rows(e.RowIndex).DataBoundItem, IStylable)
            If item Is Nothing Then Return
            Dim args As New CellStyleArgs(grid.Rows(e.RowIndex).Cells(e.ColumnIndex), e.CellStyle)
            item.ApplyStyle(args)
            item.ApplyStyle(grid.Columns(e.ColumnIndex).DataPropertyName, args)
        End Sub

    End Class

End Namespace
