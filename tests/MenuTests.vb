Imports System.Windows.Forms
Imports Xunit

Public Class MenuTests
    <Fact>
    Public Sub ArrowsMoveTheSelectionAndEnterSelectsIt()
        Using g As New StandInGame()
            Dim m As New TMenu("Test")
            m.addItem("a", "First")
            m.addItem("b", "Second")
            m.showMenu()
            m.menuTick()
            Assert.Equal({"Test by PelriRia", "First"}, g.Highlighted().OrderBy(Function(s) s.Length).Reverse())
            Assert.Contains("Second", g.Screen())

            ' A new menu takes no key for its first 200 ms.
            Threading.Thread.Sleep(250)
            m.keyDown(Keys.Down)
            GtaStandIn.Runtime.BeginFrame()
            m.menuTick()
            Assert.Contains("Second", g.Highlighted())
            Assert.Equal(TMenu.menuResult.selectItem, m.keyDown(Keys.Return))
            Assert.Equal("b", m.selectedItem().name)
        End Using
    End Sub
End Class
