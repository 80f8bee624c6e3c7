''' <summary>
''' Holds a collection of buildups and keeps a list and a name-to-position dictionary in step, so a
''' buildup can be found by name or by index. readFiles deserializes each registered application
''' file, then the user file, and folds them into this instance through merge; layers from the user
''' file are flagged userDefined. writeToFile works the other way: it strips every layer not flagged
''' userDefined, drops buildups left empty, and serializes My.Application.myLib to the user file.
''' File names must be registered with addFileName before readFiles or writeToFile are called.
''' </summary>
Public Class library
    Private p_list As New List(Of buildup)
    ''' <summary>
    ''' Maps a buildup name to its position in p_list. Any step that reorders or shortens p_list
    ''' must call reindex, or name lookups return the wrong buildup.
    ''' </summary>
    Private p_indices As New Dictionary(Of String, Integer)
    Private p_ApplicationFiles As New List(Of String)
    Private p_UserFile As String

    Public Sub New()
    End Sub
    ''' <summary>
    ''' List of standard layers 
    ''' </summary>
    ''' <returns>List(Of String)</returns>
    <Xml.Serialization.XmlIgnore>
    Public ReadOnly Property layerTypeList As List(Of String)
        Get
            ' A new list is built on every read, so callers may change it freely. XmlIgnore keeps
            ' it out of the saved file.
            Dim retVal As New List(Of String)
            retVal.Add("Angabe des Gewichts")
            retVal.Add("Monolitisch")
            retVal.Add("Rechteckige Querschnitte mit Achsabstand")
            retVal.Add("Allgemeine Querschnitte mit Achsabstand")
            Return retVal
        End Get
    End Property

    Public Property buildups As List(Of buildup)
        Get
            Return p_list
        End Get
        Set(value As List(Of buildup))
            ' The setter replaces the list without calling reindex, so p_indices keeps the old
            ' positions until sort or writeToFile rebuilds them.
            p_list = value
        End Set
    End Property

    ''' <summary>
    ''' The registered file names are kept, so readFiles can reload into the same instance after
    ''' Clear.
    ''' </summary>
    Public Sub Clear()
        p_list.Clear
        p_indices.Clear()
    End Sub

    Public Sub sort()
        ' Sorting is ordinal and ignores case, so "beam" and "Beam" sort together. The positions
        ' all change, which is why reindex follows.
        p_list = p_list.OrderBy(Function(x) x.name, StringComparer.OrdinalIgnoreCase).ToList
        reindex()
    End Sub

    ''' <summary>
    ''' Rebuilds p_indices after p_list was reordered or shortened.
    ''' </summary>
    Private Sub reindex()
        p_indices.Clear()
        ' If two buildups share a name, the later position wins.
        For i As Integer = 0 To p_list.Count - 1
            p_indices(p_list(i).name) = i
        Next
    End Sub

    Public ReadOnly Property applicationFiles As List(Of String)
        Get
            Return p_ApplicationFiles
        End Get
    End Property
    Public ReadOnly Property userFile As String
        Get
            Return p_UserFile
        End Get
    End Property
    ''' <summary>
    ''' Writes library to UserFile
    ''' </summary>
    Public Function writeToFile() As String
        ' currentLayer and currentBuildup are declared outside the loops so the error messages can
        ' name the item that failed.
        Dim currentLayer As New layer
        Dim currentBuildup As New buildup
        Dim writeLib As library = Me
        Try
            ' Both loops run backwards so that removing an item does not shift the items still to
            ' be visited. writeLib is Me, so this pruning changes the live library.
            For i As Integer = writeLib.buildups.Count - 1 To 0 Step -1
                currentBuildup = writeLib.buildups(i)
                Try
                    For j As Integer = currentBuildup.layers.Count - 1 To 0 Step -1
                        currentLayer = currentBuildup.layers(j)
                        If Not currentLayer.userDefined Then
                            currentBuildup.remove(currentLayer)
                        End If
                    Next
                Catch ex As Exception
                    ' A failure inside one buildup is reported, and the outer loop goes on with
                    ' the next buildup. A failure in the outer loop ends all pruning.
                    MsgBox("Error removing layer " & currentLayer.ToString & vbCrLf & Err.Description, vbOKOnly)
                End Try
                ' A buildup is dropped once it has no user layers left, so the saved file never
                ' holds empty buildups.
                If currentBuildup.layers.Count = 0 Then writeLib.buildups.Remove(currentBuildup)
            Next
        Catch buildupError As Exception
            MsgBox("Error removing buildup " & currentBuildup.name & vbCrLf & Err.Description, vbOKOnly)
        End Try
        ' Removals shifted positions in p_list, so the dictionary is rebuilt before anything looks
        ' up by name.
        reindex()
        Dim file As IO.StreamWriter = Nothing
        Try
            Dim writer As New Xml.Serialization.XmlSerializer(GetType(library))
            file = New IO.StreamWriter(p_UserFile)
            Dim xmlWriter As Xml.XmlWriter
            Dim setting As New Xml.XmlWriterSettings
            setting.Indent = True
            ' Entitize writes newlines inside values as character entities, so they survive a
            ' later read.
            setting.NewLineHandling = Xml.NewLineHandling.Entitize
            xmlWriter = Xml.XmlWriter.Create(file, setting)
            xmlWriter.WriteStartDocument()
            ' The header comment is written before the serialized library, so it sits above the
            ' root element.
            xmlWriter.WriteComment(setting.NewLineChars &
                "AlveNo Materialbibliothek " & setting.NewLineChars & _
                "--------------------------------" & setting.NewLineChars & _
                "Datei von " & Now.ToString )
            writer.Serialize(xmlWriter, My.Application.myLib)
            xmlWriter.WriteEndDocument()
            xmlWriter.Close
            file.Close
            ' Only the bare file name is returned, for display. Any failure closes the stream and
            ' is rethrown with the original error as its inner exception.
            Return IO.Path.GetFileName(p_UserFile)
        Catch fileError As Exception
            If file IsNot Nothing Then file.Close
            Throw New Exception("Fehler beim Schreiben in der Datei " & IO.Path.GetFileName(p_UserFile) , fileError)
        End Try
    End Function

    ''' <summary>
    ''' Builds a sample buildup with five layers, writes the whole library to a fixed path, then
    ''' replaces My.Application.myLib with two other fixed files merged together.
    ''' </summary>
    Public Sub demoCreateAndRead()
        Dim monoBU As New buildup
        Dim firstLayer As New layer(layer.LayerTypes.Gewichtsangabe)
        firstLayer.name = "test"
        firstLayer.gDirect = 1.1
        firstLayer.isInterior = True
        monoBU.add(firstLayer)
        Dim secondLayer As New layer("täst2", layer.LayerTypes.Gewichtsangabe, 2.0)
        monoBU.add(secondLayer)
        monoBU.add(New layer("solid", layer.LayerTypes.Schichtstaerke, 5, 0.1))
        monoBU.add(New layer("balkenlüge", layer.LayerTypes.Balkenlage, 5, 0.12, 0.26, 0.65))
        monoBU.add(New layer("balkenlüge Stahl", layer.LayerTypes.Querschnittslage, 78.5, 0.012, 0.65))
        monoBU.move(0, 1)
        monoBU.type = buildup.buildupTypes.library
        monoBU.name = "UserBuildüp01"
        My.Application.myLib.add(monoBU)
        ' Construct an instance of the XmlSerializer with the type
        ' of object that is being deserialized.
        Dim mySerializer As _
          New Xml.Serialization.XmlSerializer(GetType(library))
        Dim myWriter As New IO.StreamWriter("d:\temp\userdefined_y.xml")
        Dim xmlWriter As Xml.XmlWriter
        Dim setting As New Xml.XmlWriterSettings
        setting.Indent = True
        setting.NewLineHandling = Xml.NewLineHandling.Entitize
        xmlWriter = Xml.XmlWriter.Create(myWriter, setting)
        xmlWriter.WriteStartDocument()
        xmlWriter.WriteComment("This" & setting.NewLineChars & "is")
        xmlWriter.WriteComment("it.")
        mySerializer.Serialize(xmlWriter, My.Application.myLib)
        xmlWriter.WriteEndDocument()
        xmlWriter.Close
        myWriter.Close

        ' The library just built is thrown away here; the file written above is opened but never
        ' deserialized.
        My.Application.myLib = New library
        Dim myReader As New IO.StreamReader("d:\temp\userdefined_y.xml")
        Dim aufbautenReader As IO.TextReader = New IO.StreamReader("d:\-31- AlveNo\dev\vb.net\AlneTix\AlneTix\Aufbauten2017.xml")
        Dim bauteileReader As IO.TextReader = New IO.StreamReader("d:\-31- AlveNo\dev\vb.net\AlneTix\AlneTix\Bauteile2017.xml")
        Dim aufbautenLib As library = CType(mySerializer.Deserialize(aufbautenReader), library)
        Dim bauteileLib As library = CType(mySerializer.Deserialize(bauteileReader), library)
        myReader.Close
        aufbautenReader.Close
        bauteileReader.Close
        ' Buildups from bauteileLib are folded into aufbautenLib, and its layers replace
        ' same-named layers.
        aufbautenLib.merge(bauteileLib)
        My.Application.myLib = aufbautenLib
    End Sub

    Public Sub readFiles()
        Dim mySerializer As New Xml.Serialization.XmlSerializer(GetType(library))
        Dim buildupLib As library
        ' The Serialising flag is set for the time the files are being loaded and cleared
        ' afterwards, also when a file fails to load.
        My.Application.Serialising = True
        Try
            ' Clearing first makes a reload replace the contents instead of adding to them.
            Clear()
            ' Files are merged in the order they were registered, so a later file's layer replaces
            ' an earlier one with the same name. Files that do not exist are skipped without
            ' notice.
            For Each buildupFile As String In p_ApplicationFiles
                If IO.File.Exists(buildupFile) Then
                    Using myReader As IO.TextReader = New IO.StreamReader(buildupFile)
                        buildupLib = CType(mySerializer.Deserialize(myReader), library)
                    End Using
                    merge(buildupLib)
                End If
            Next
            If IO.File.Exists(p_UserFile) Then
                Using myReader As IO.TextReader = New IO.StreamReader(p_UserFile)
                    buildupLib = CType(mySerializer.Deserialize(myReader), library)
                End Using
                ' The user file is merged last and with userDefined set, so its layers override
                ' application layers of the same name and are the ones writeToFile keeps.
                merge(buildupLib, True)
            End If
        Finally
            My.Application.Serialising = False
        End Try
    End Sub
    Public Sub add(ByVal myBuildup As buildup)
        ' Duplicate names are rejected, because p_indices can hold only one position per name.
        If p_indices.ContainsKey(myBuildup.name) Then
            Throw New Exception("Buildup name exists.")
        Else
            p_list.Add(myBuildup)
            ' The new item is last in p_list, so its index is Count - 1.
            p_indices.Add(myBuildup.name, p_list.Count - 1)
        End If
    End Sub
    Public Sub addFileName(ByVal fileName As String, Optional userDefined As Boolean = False)
        If userDefined Then
            ' There is only one user file, so a new name replaces the old one. Application files
            ' are added only once, matched by exact string.
            p_UserFile = fileName
        Else
            If Not p_ApplicationFiles.Contains(fileName) Then p_ApplicationFiles.Add(fileName)
        End If
    End Sub

    Public Sub merge(ByVal sourceBuildup As buildup, Optional userDefined As Boolean = False)
        Dim myNewLayer, currentLayer As layer
        ' Buildups are matched by name.
        Dim targetBuildup As buildup = p_list.Find(Function(x) x.name = sourceBuildup.name)
        If targetBuildup Is Nothing Then
            ' A new buildup is taken over whole and appended. Its layers are flagged only when
            ' they come from the user file.
            If userDefined Then
                For Each myNewLayer In sourceBuildup.layers
                    myNewLayer.userDefined = True
                Next
            End If
            p_list.Add(sourceBuildup)
            p_indices.Add(sourceBuildup.name, p_list.Count - 1)
        Else
            For Each myNewLayer In sourceBuildup.layers
                ' A source layer with the same name as a target layer replaces it at the same
                ' position, and new names are appended. For example, target A,B,C merged with
                ' source B',D gives A,B',C,D.
                currentLayer = targetBuildup.layers.Find(Function(x) x.name = myNewLayer.name)
                If userDefined Then myNewLayer.userDefined = True
                If currentLayer Is Nothing Then
                    targetBuildup.add(myNewLayer)
                Else
                    Dim currentLayers As List(Of layer) = targetBuildup.layers
                    Dim ix As Integer = currentLayers.IndexOf(currentLayer)
                    currentLayers.RemoveAt(ix)
                    currentLayers.Insert(ix, myNewLayer)
                End If
            Next
        End If
    End Sub
    Public Sub merge(ByVal newLibrary As library, Optional userDefined As Boolean = False)
        For Each buildup As buildup In newLibrary.buildups
            ' Buildups are merged one at a time in source order, through the buildup overload
            ' above.
            merge(buildup, userDefined)
        Next
    End Sub

    <Xml.Serialization.XmlIgnore>
    Public ReadOnly Property nameList As List(Of String)
        Get
            Dim retVal As New List(Of String)
            ' The names come back in p_list order, so after sort they are alphabetical.
            For Each bu As buildup In p_list
                retVal.Add(bu.name)
            Next
            Return retVal
        End Get
    End Property

    Default Public ReadOnly Property getBuildup(ByVal name As String) As Object
        Get
            ' An unknown name returns Nothing instead of throwing. The result is only correct
            ' while p_indices matches p_list.
            If p_indices.ContainsKey(name) Then
                Return p_list(p_indices(name))
            Else
                Return Nothing
            End If
        End Get
    End Property
    Default Public ReadOnly Property getBuildup(ByVal index As Integer) As Object
        Get
            ' No range check is done here, so an index outside 0 to Count - 1 throws from the
            ' list.
            Return p_list(index)
        End Get
    End Property
End Class
