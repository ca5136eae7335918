' Behaviour of AIClass and DataClass that the rest of the game relies on.
Public Class CoreTests
    <Fact>
    Public Sub SeaSplitsTheLandAreas()
        Dim g As GameClass = NewGame()
        g.Data.AddLandscapeType()
        g.Data.LandscapeTypeObj(1).IsSea = True
        For y As Integer = 0 To 8
            g.Data.MapObj(0).HexObj(4, y).LandscapeType = 1
        Next
        Assert.Equal(1, g.AIObj.HexSA(0, 0))
        Assert.Equal(2, g.AIObj.HexSA(8, 8))
        Assert.Equal(0, g.AIObj.HexSA(4, 3))
        Assert.Equal(0, g.AIObj.HexSA(-1, 3))
    End Sub

    <Fact>
    Public Sub AnItemTypeAddedInTheEditorKeepsTheProductionAlreadyRecorded()
        Dim g As GameClass = NewGame()
        g.Data.AddItemType()
        ' n is the counter right after the first add, so row n of SProd belongs to that new type,
        ' and a later add must neither clear nor shift it.
        Dim n As Integer = g.Data.ItemTypeCounter
        g.Data.RegimeObj(0).SProd(n, 1) = 7
        g.Data.AddItemType()
        Assert.Equal(7, g.Data.RegimeObj(0).SProd(n, 1))
        g.Data.RemoveItemType(n + 1) ' its row stays in SProd
        ' After the removal, the next add must still find row n at 7, and the row it takes at n +
        ' 1 must read 0 for the new type.
        g.Data.AddItemType()
        Assert.Equal(7, g.Data.RegimeObj(0).SProd(n, 1))
        Assert.Equal(0, g.Data.RegimeObj(0).SProd(n + 1, 1))
    End Sub

    <Fact>
    Public Sub ASavedGameKeepsItsGameSlotNatoAndSmallPictures()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        ' Regime slots and game slots get different values, so the asserts show that the game
        ' slots themselves came back from the file.
        g.Data.RegimeSlotNato(2) = 3 : g.Data.GameSlotNato(2) = 7
        g.Data.RegimeSlotSmallGfx(2) = 4 : g.Data.GameSlotSmallGfx(2) = 8
        Dim fn As String = IO.Path.GetTempFileName()
        g.Data.serialize(fn)
        Dim d As DataClass = DataClass.deserialize(fn)
        IO.File.Delete(fn)
        Assert.Equal(7, d.GameSlotNato(2))
        Assert.Equal(8, d.GameSlotSmallGfx(2))
    End Sub

    <Fact>
    Public Sub AGameFileHoldingATypeFromOutsideTheGameIsRefused()
        Dim fn As String = IO.Path.GetTempFileName()
        Using fs As New IO.FileStream(fn, IO.FileMode.Create)
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' The file holds only an ArrayList with one string, written by the plain
            ' BinaryFormatter, so deserialize has to refuse it rather than return it.
            bf.Serialize(fs, New ArrayList From {"Small Front"})
        End Using
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() DataClass.deserialize(fn))
        IO.File.Delete(fn)
    End Sub

    <Fact>
    Public Sub RemovingALibraryKeepsTheHexValuesOfAnotherLibrarysVariable()
        Dim g As GameClass = NewGame()
        g.Data.AddLibrary()
        g.Data.AddLibrary()
        g.Data.AddLibVar(1) ' variable 0 belongs to library 1
        Dim h As HexClass = g.Data.MapObj(0).HexObj(2, 2)
        h.AddHexLibVar(0, 5)
        ' Removing library 0 moves library 1 down to slot 0, and the variable's libId must follow
        ' it while the hex keeps its one entry (counter 0) with value 5.
        g.Data.RemoveLibrary(0)
        Assert.Equal(0, g.Data.LibVarObj(0).libId.libSlot)
        Assert.Equal(5, h.GetHexLibVarValue(0))
        Assert.Equal(0, h.HexLibVarCounter)
    End Sub
End Class
