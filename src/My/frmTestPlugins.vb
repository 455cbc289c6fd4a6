' Fills the plugin cache when the form loads, then lists each cache entry's key and version in a
' two-column list view.
Imports Valtatia.Logging
Imports Valtatia.PcsServicePlugins
Imports PlantControlSystem.Service.DataContracts

Namespace My
    Public Class frmTestPlugins
        Public Property Profile As ServiceProfile

        Private Sub frmTestPlugins_Load(sender As Object, e As EventArgs) Handles Me.Load
            LoadPlugins()
        End Sub

        Private Sub LoadPlugins()

            ' Clear removes columns as well as items, so both headers are added again on each
            ' rebuild.
            lstPlugins.Clear()

            lstPlugins.Columns.Add(New ColumnHeader() With {.Text = "Name", .Width = 125})
            lstPlugins.Columns.Add(New ColumnHeader() With {.Text = "Version", .Width = 75})

            Config.FillPluginsCache(Me)

            For Each pluginCache In Config.PluginsCache

                ' The entry's key fills the Name column, and its Version as text fills the Version
                ' column.
                Dim lvItem = lstPlugins.Items.Add(pluginCache.Key)
                lvItem.SubItems.Add(New ListViewItem.ListViewSubItem With {.Text = pluginCache.Value.Version.ToString})

            Next

        End Sub

        Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click

            Me.Close()

        End Sub

    End Class
End Namespace
