''' <summary>
''' Owner-drawn list box that paints each ServiceTask item as three left-aligned columns on one
''' line: its ID, an "Active" marker, and its description. Column widths are measured from sample
''' text in the item font on every draw, so they follow font changes.
''' </summary>
Public Class ScheduledTaskListBox
  Inherits ListBox

  Public Sub New()
    ' OwnerDrawFixed routes all painting through OnDrawItem with one uniform item height.
    DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
  End Sub

  Protected Overrides Sub OnDrawItem(e As System.Windows.Forms.DrawItemEventArgs)
    e.DrawBackground()

    ' Index is -1 when there is nothing to draw; background and focus rectangle are still painted.
    ' Every item must be a ServiceTask or the DirectCast throws.
    If (e.Index >= 0) AndAlso (e.Index < Items.Count) Then
      Dim stTask As ServiceTask = DirectCast(Items.Item(e.Index), ServiceTask)
      Using sf As New StringFormat(StringFormatFlags.NoWrap)
        sf.Trimming = StringTrimming.None

        ' Sizes the ID column for three digits; with NoWrap and no trimming, wider IDs are clipped
        ' at the column rectangle.
        Const c_strSpace As String = "000"
        Dim intSpaceWidth As Integer = e.Graphics.MeasureString(c_strSpace, e.Font, e.Bounds.Width, sf).Width

        ' Reserves room for the word "Disabled", although only "Active" or an empty string is
        ' drawn in this column.
        Const c_strStatus As String = "Disabled"
        Dim intStatusWidth As Integer = e.Graphics.MeasureString(c_strStatus, e.Font, e.Bounds.Width - 10 - intSpaceWidth, sf).Width

        ' Remainder after two 10-pixel gaps; e.g. bounds 300, ID 20, status 50 gives
        ' 300-20-10-50-10 = 210. Non-positive widths skip the description.
        Dim intDescriptionWidth As Integer = e.Bounds.Width - intSpaceWidth - 10 - intStatusWidth - 10

        Using sb As New SolidBrush(e.ForeColor)
          Dim rf As Rectangle

          rf = New Rectangle(e.Bounds.Left, e.Bounds.Top, intSpaceWidth, e.Bounds.Height)
          e.Graphics.DrawString(stTask.ServiceTasksID.ToString, e.Font, sb, rf, sf)

          rf = New Rectangle(e.Bounds.Left + intSpaceWidth + 10, e.Bounds.Top, intStatusWidth, e.Bounds.Height)
          e.Graphics.DrawString(CStr(IIf(stTask.ServiceTasksActive, "Active", "")), e.Font, sb, rf, sf)

          If intDescriptionWidth > 0 Then
            rf = New Rectangle(e.Bounds.Left + intSpaceWidth + 10 + intStatusWidth + 10, e.Bounds.Top, intDescriptionWidth, e.Bounds.Height)
            e.Graphics.DrawString(stTask.ServiceTasksDescription, e.Font, sb, rf, sf)
          End If
        End Using
      End Using
    End If

    e.DrawFocusRectangle()
  End Sub

End Class
