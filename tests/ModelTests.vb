Imports Xunit

''' <summary>
''' The jobs of the model as the Bauteilbibliothek window runs them. One class, because the model
''' shares Application.myLib and Application.Serialising.
''' </summary>
Public Class ModelTests
    ''' <summary>
    ''' xUnit builds a new ModelTests instance for each Fact, so every test gets its own empty
    ''' folder under the temp path, and file names such as user.wmlib in two tests never meet.
    ''' </summary>
    Private ReadOnly folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName

    <Fact>
    Public Sub ReadFilesMergesProgramFilesThenTheUserFile()
        Dim first = IO.Path.Combine(folder, "a.wmlib"), second = IO.Path.Combine(folder, "b.wmlib"), user = IO.Path.Combine(folder, "user.wmlib")
        ' Two program files and one user file all describe the buildup Wand, so the test can see
        ' which file wins for each layer and in what order layers appear.
        Call <library><buildups><buildup type="buildup" name="Wand"><layers>
                 <layer layerType="Gewichtsangabe"><name>Putz</name><gDirect>0.3</gDirect></layer>
                 <layer layerType="Schichtstaerke"><name>Ziegel</name><gamma>18</gamma><h>20</h></layer>
             </layers></buildup></buildups></library>.Save(first)
        Call <library><buildups><buildup type="buildup" name="Wand"><layers>
                 <layer layerType="Gewichtsangabe"><name>Putz</name><gDirect>0.5</gDirect></layer>
                 <layer layerType="Gewichtsangabe"><name>Daemmung</name><gDirect>0.1</gDirect></layer>
             </layers></buildup></buildups></library>.Save(second)
        Call <library><buildups><buildup type="buildup" name="Wand"><layers>
                 <layer layerType="Schichtstaerke"><name>Ziegel</name><gamma>12</gamma><h>24</h></layer>
             </layers></buildup></buildups></library>.Save(user)
        Dim lib1 As New library
        lib1.addFileName(first)
        ' A path with no file behind it is registered on purpose; the readFiles call below is
        ' expected to pass over it without throwing.
        lib1.addFileName(IO.Path.Combine(folder, "missing.wmlib"))
        lib1.addFileName(second)
        ' The True marks this as the user file, whose layers later count as user-defined.
        lib1.addFileName(user, True)

        lib1.readFiles()

        Dim wand As buildup = lib1("Wand")
        ' Layers are expected in the order they are first met: Putz and Ziegel from a.wmlib, then
        ' Daemmung, which only b.wmlib has.
        Assert.Equal({"Putz", "Ziegel", "Daemmung"}, wand.nameList)
        ' Putz is 0.3 in a.wmlib and 0.5 in b.wmlib, so 0.5 means a later file replaces an earlier
        ' layer of the same name.
        Assert.Equal(0.5, wand.layers(0).gDirect)
        Assert.Equal(12.0, wand.layers(1).gamma)
        ' Only Ziegel, which the user file supplied, is expected to be user-defined.
        Assert.Equal({False, True, False}, wand.layers.Select(Function(l) l.userDefined))
        ' The shared Serialising flag must be back to False after reading, here and again after
        ' the failed read below.
        Assert.False(Application.Serialising)

        ' An unclosed root element makes b.wmlib unreadable, so readFiles is expected to throw an
        ' InvalidOperationException or a type derived from it.
        IO.File.WriteAllText(second, "<library>")
        Assert.ThrowsAny(Of InvalidOperationException)(Sub() lib1.readFiles())
        Assert.False(Application.Serialising)
    End Sub

    <Fact>
    Public Sub WriteToFileKeepsOnlyUserLayersAndReadsBack()
        Dim file = IO.Path.Combine(folder, "user.wmlib")
        Dim lib1 As New library
        ' The model reads the shared Application.myLib, so the library under test is put there
        ' first.
        Application.myLib = lib1
        lib1.addFileName(file, True)
        Dim wand As New buildup With {.name = "Wand"}, decke As New buildup With {.name = "Decke"}
        ' Putz and Estrich are added while Serialising is True and are not expected to survive
        ' writing, so Decke keeps no layer and is expected to be gone from lib1 afterwards.
        Application.Serialising = True
        wand.add(New layer("Putz", layer.LayerTypes.Gewichtsangabe, 0.3))
        decke.add(New layer("Estrich", layer.LayerTypes.Schichtstaerke, 22, 5))
        Application.Serialising = False
        wand.add(New layer("Ziegel", layer.LayerTypes.Schichtstaerke, 18, 20) With {.lambda = 0.08, .comment = "Hochlochziegel"})
        lib1.add(wand)
        lib1.add(decke)

        ' writeToFile is expected to return only the file name, not the full path.
        Assert.Equal("user.wmlib", lib1.writeToFile())
        Assert.Null(lib1("Decke"))

        Dim read As New library
        read.addFileName(file, True)
        read.readFiles()
        Assert.Equal({"Wand"}, read.nameList)
        Dim wand2 As buildup = read("Wand")
        Dim ziegel As layer = wand2.getLayer(0)
        Assert.Equal({"Ziegel"}, wand2.nameList)
        ' The expected 3.6 equals 18 × 20 / 100, compared to six decimal places.
        Assert.Equal(3.6, ziegel.g, 6)
        Assert.True(ziegel.userDefined)
        Assert.Equal(0.08, ziegel.lambda)
        Assert.Equal("Hochlochziegel", ziegel.comment)
    End Sub

    <Fact>
    Public Sub TheStandardLibraryReads()
        Dim lib1 As New library
        ' Standard.wmlib has to be copied to a Bauteile folder next to the test output.
        lib1.addFileName(IO.Path.Combine(AppContext.BaseDirectory, "Bauteile", "Standard.wmlib"))
        lib1.readFiles()
        Assert.Contains(lib1.buildups, Function(b) b.type = buildup.buildupTypes.buildup AndAlso b.layers.Count > 0)
        Assert.Contains(lib1.buildups, Function(b) b.type = buildup.buildupTypes.library AndAlso b.layers.Count > 0)
    End Sub

    <Fact>
    Public Sub GetArrayGivesTheColumnsThatFromDataReads()
        Dim bu As New buildup
        bu.add(New layer("Putz", layer.LayerTypes.Gewichtsangabe, 0.3))
        bu.add(New layer("Balken", layer.LayerTypes.Balkenlage, 5, 10, 20, 62.5))
        bu.layers(0).isInterior = True
        Dim data = bu.getArray(True)
        ' The buildup's array is expected to have 12 columns, while a single layer's array has 8.
        Assert.Equal(12, data.GetLength(1))
        Assert.Equal(8, DirectCast(bu.layers(1).getArray, Object()).Length)
        ' The caller's sheet turns the typeIndex formula of column 9 into the index.
        data(0, 9) = 1
        data(1, 9) = 3

        Dim back As New buildup
        back.fromData(data)

        Assert.Equal({"Putz", "Balken"}, back.nameList)
        ' The Balken weight is expected to be 0.16, which equals 5 × 10 × 20 / 62.5 / 100.
        Assert.Equal({0.3, 0.16}, back.layers.Select(Function(l) Math.Round(l.g, 6)))
        Assert.Equal({True, False}, back.layers.Select(Function(l) l.isInterior))
    End Sub

    <Fact>
    Public Sub FromDataReadsACallersArray()
        Dim data(,) As Object = {{"Stahl", 78.5, 0, 0, 200, 50, 0, "ja", "", 4},
                                 {" ", 1, 0, 0, 0, 0, 0, True, "", 2},
                                 {"Platte", 0, 0, 0, 0, 0, 0.2, 0, "", 7}}
        Dim bu As New buildup

        ' Three rows are expected to give two layers, and the text "ja" is expected to count as
        ' interior.
        bu.fromData(data)
        Assert.Equal({layer.LayerTypes.Querschnittslage, layer.LayerTypes.Gewichtsangabe}, bu.layers.Select(Function(l) l.layerType))
        Assert.Equal({True, False}, bu.layers.Select(Function(l) l.isInterior))

        ' A one-dimensional array is expected to leave the buildup empty, clearing the two layers
        ' it already had.
        bu.fromData(New Object() {"Stahl", 78.5})
        Assert.Empty(bu.layers)
    End Sub

    <Fact>
    Public Sub WeightsFollowTheLayerType()
        Dim bu As New buildup
        bu.add(New layer("Putz", layer.LayerTypes.Gewichtsangabe, 0.3))
        bu.add(New layer("Ziegel", layer.LayerTypes.Schichtstaerke, 18, 20))
        bu.add(New layer("Balken", layer.LayerTypes.Balkenlage, 5, 10, 20, 62.5))
        bu.add(New layer("Stahl", layer.LayerTypes.Querschnittslage, 5, 200, 50))
        bu.layers(0).isInterior = True
        bu.layers(2).isInterior = True

        ' The expected 0.2 for Stahl equals 5 × 200 / 50 / 100.
        Assert.Equal({0.3, 3.6, 0.16, 0.2}, bu.layers.Select(Function(l) Math.Round(l.g, 6)))
        ' The total 4.26 is 0.3 + 3.6 + 0.16 + 0.2, and the interior 0.46 counts only layers 0 and
        ' 2: 0.3 + 0.16.
        Assert.Equal(4.26, bu.g(), 5)
        Assert.Equal(0.46, bu.gInterior(), 5)
    End Sub

    <Fact>
    Public Sub InsertAndMoveLayers()
        Dim bu As New buildup
        bu.add(New layer("A", layer.LayerTypes.Gewichtsangabe, 1))
        bu.add(New layer("B", layer.LayerTypes.Gewichtsangabe, 2))

        ' insert is expected to place a layer named Neue Schicht with weight 0.1 at the given
        ' index.
        bu.insert(1)
        Assert.Equal({"A", "Neue Schicht", "B"}, bu.nameList)
        Assert.Equal(0.1, bu.layers(1).g, 6)

        Assert.Equal(2, bu.move(0, 2))
        Assert.Equal({"Neue Schicht", "B", "A"}, bu.nameList)
        ' A target past the end is expected to stop at the last index, 2, and a target of −1 to
        ' stop at 0, so the order stays the same.
        Assert.Equal(2, bu.move(2, 3))
        Assert.Equal(0, bu.move(0, -1))
        Assert.Equal({"Neue Schicht", "B", "A"}, bu.nameList)
    End Sub

    <Fact>
    Public Sub LibraryRefusesATakenNameAndFindsByName()
        Dim lib1 As New library
        Dim wand As New buildup With {.name = "Wand"}
        lib1.add(wand)

        ' Assert.Throws checks the exact type, so adding a taken name must throw Exception itself,
        ' not a subclass.
        Assert.Throws(Of Exception)(Sub() lib1.add(New buildup With {.name = "Wand"}))
        Assert.Same(wand, lib1("Wand"))
        Assert.Null(lib1("Dach"))

        Dim dach As New buildup With {.name = "Dach"}
        lib1.add(dach)
        lib1.sort()
        ' After sort, lookup by name is still expected to return the same object.
        Assert.Same(dach, lib1("Dach"))
    End Sub
End Class
