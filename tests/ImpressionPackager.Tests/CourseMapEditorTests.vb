Imports Impression.Editors.MapEditors
Imports Impression.Persistence

''' <summary>
''' The packager's course tree (net48, under Mono): a reload, as after "Modify course map...", keeps
''' the ticks, the course root's too.
''' </summary>
Public Class CourseMapEditorTests

    <Fact>
    Public Sub TheRootKeepsItsTickWhenTheMapIsReloaded()
        Dim map As New CourseMap With {.Name = "Course"}
        map.Append({"L1", "L2"})
        Using cme As New CourseMapEditor With {.Checkboxes = True}
            cme.LoadMap(map)
            cme.TreeView.Nodes(0).Checked = True

            cme.LoadMap(cme.GetMap)

            Assert.True(cme.TreeView.Nodes(0).Checked)
        End Using
    End Sub

End Class
