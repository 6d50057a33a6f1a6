Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Tests TMenu on its own, without a script. Items are added, and the menu is shown and ticked.
''' Then the keyDown results, the selected item and the highlighted texts are checked. The last test
''' runs one paging check on two types: the TMenu this project references and the TMenu type loaded
''' by name from Oblivion.dll. Both are driven late bound.
''' </summary>
Public Class MenuTests
    <Fact>
    Public Sub ArrowsMoveTheSelectionAndEnterSelectsIt()
        Using g As New StandInGame()
            Dim m As New TMenu("Test")
            m.addItem("a", "First")
            m.addItem("b", "Second")
            m.showMenu()
            m.menuTick()
            ' Sorting the two black texts by length, longest first, fixes their order: the title,
            ' then the selected item.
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

    <Fact>
    Public Sub EnterOnAnEmptyPageSelectsNothingAndAShorterMenuReopensOnItsFirstItem()
        Using g As New StandInGame()
            Dim m As New TMenu("Test")
            m.showMenu()
            Threading.Thread.Sleep(250)
            ' With no items, Enter returns none instead of a selection.
            Assert.Equal(TMenu.menuResult.none, m.keyDown(Keys.Return))

            m.addItem("a", "First")
            m.addItem("b", "Second")
            m.addItem("c", "Third")
            ' Up moves the selection off item 0 before closing. After Clear and one new item, the
            ' reopened menu must still highlight that item.
            m.keyDown(Keys.Up)
            m.closeMenu()
            m.Clear()
            m.addItem("d", "Only")
            m.showMenu()
            m.menuTick()
            Assert.Contains("Only", g.Highlighted())
            Assert.Equal(TMenu.menuResult.navigate, m.keyDown(Keys.Right))
        End Using
    End Sub

    <Fact>
    Public Sub AFixedItemAddedAfterTheItemsStillStartsANewPageOnceOneIsFull()
        Dim bin As String = IO.Path.GetDirectoryName(New Uri(GetType(StandInGame).Assembly.CodeBase).LocalPath)
        Dim oblivionMenu As Type = Reflection.Assembly.LoadFrom(IO.Path.Combine(bin, "Oblivion.dll")).GetType("TMenu")
        ' m is an Object, so addItem and menus resolve at run time. This lets one loop drive both
        ' types.
        For Each m As Object In {New TMenu("Test"), Activator.CreateInstance(oblivionMenu, "Test")}
            For i As Integer = 1 To 40
                m.addItem("i" & i, "Item " & i)
                ' 33 items, then a fixed item, then 7 more. The check expects exactly 2 pages, so
                ' the fixed item added later must still count toward a page.
                If i = 33 Then m.addFixedItem("fixed", "Fixed")
            Next
            Assert.Equal(2, CInt(m.menus.Count))
        Next
    End Sub
End Class
