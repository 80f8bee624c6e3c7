''' <summary>
''' Keeps an ordered, named list of layer objects and derives totals from it: g adds every layer's
''' g, and gInterior adds only those flagged interior. fromData rebuilds the list from a
''' two-dimensional array in the same column order that getArray writes, so a table can round-trip
''' through both. sort and flush replace the list object instead of changing it, so a list taken
''' earlier from layers no longer follows the buildup.
''' </summary>
Public Class buildup
    Public Enum buildupTypes
        library = 0
        buildup = 1
    End Enum
    Private p_list As New List(Of layer)
    Private p_name As String
    Private p_type As buildupTypes
    Private p_userDefined As Boolean
    ''' <summary>
    ''' Randomize seeds the generator from the system timer. Each of the eight draws scales Rnd's
    ''' result in [0,1) to an index from 0 to 25, giving a placeholder name of eight capital
    ''' letters.
    ''' </summary>
    Public Sub New()
        Randomize()
        Dim dice As Single
        Dim s As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        type = buildupTypes.library
        p_name = ""
        For i = 1 To 8
            dice = Rnd()
            p_name &= s(CInt(dice * (s.Length - 1)))
        Next
    End Sub
    Public Sub flush()
        p_list = New List(Of layer)
    End Sub
    Public Property userDefined() As Boolean
        Get
            ' The getter ignores the stored value and returns True if any layer is user-defined.
            ' Setting False therefore changes nothing a reader sees, while setting True marks
            ' every layer.
            p_userDefined = False
            For Each l As layer In layers
                If l.userDefined Then
                    p_userDefined = True
                    Exit For
                End If
            Next
            Return p_userDefined
        End Get
        Set(ByVal value As Boolean)
            p_userDefined = value
            If value Then
                For Each l As layer In layers
                    l.userDefined = value
                Next
            End If
        End Set
    End Property
    Public Sub add(ByVal item As layer)
        p_list.Add(item)
    End Sub
    Public Sub remove(ByVal item As layer)
        ' List.Remove reports a missing item only by returning False, and that result is ignored
        ' here.
        Try
            p_list.Remove(item)
        Catch e As Exception
        End Try
    End Sub
    Public Sub sort()
        ' OrdinalIgnoreCase compares names by character code, ignoring case. ToList builds a new
        ' list, which replaces the old one.
        p_list = p_list.OrderBy(Function(x) x.name, StringComparer.OrdinalIgnoreCase).ToList
    End Sub
    <Xml.Serialization.XmlAttribute()>
    Public Property type() As buildupTypes
        Get
            Return p_type
        End Get
        Set(ByVal value As buildupTypes)
            p_type = value
        End Set
    End Property
    Public Property layers() As List(Of layer)
        Get
            Return p_list
        End Get
        Set(ByVal value As List(Of layer))
            p_list = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute()>
    Public Property name() As String
        Get
            Return p_name
        End Get
        Set(ByVal value As String)
            p_name = value
        End Set
    End Property
    Public Function gInterior() As Single
        Dim result As Single = 0
        For Each l As layer In p_list
            If l.isInterior Then result += l.g
        Next
        Return result
    End Function
    Public Function g() As Single
        Dim result As Single = 0
        For Each l As layer In p_list
            result += l.g
        Next
        Return result
    End Function
    Public Sub append(b As buildup)
        ' AddRange adds references, so the same layer objects then belong to both buildups, and an
        ' edit in one shows in the other.
        p_list.AddRange(b.layers)
    End Sub
    <Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property nameList() As List(Of String)
        Get
            Dim result As New List(Of String)
            For Each item In p_list
                result.Add(item.name)
            Next
            Return result
        End Get
    End Property
    Public ReadOnly Property getLayer(ByVal index As Integer)
        Get
            Return p_list.Item(index)
        End Get
    End Property
    Public ReadOnly Property getArray(Optional ByVal includeFormulasR1C1 As Boolean = False) As Object(,)
        Get
            Dim l As Object()
            ' The upper bounds 7 and 11 match the eight or twelve entries that layer.getArray
            ' returns. With no layers the first bound is -1, so the array has no rows.
            Dim result(layers.Count - 1, If(includeFormulasR1C1, 11, 7)) As Object
            For row As Long = 0 To p_list.Count - 1
                l = p_list.Item(row).getArray(includeFormulasR1C1)
                For col As Long = 0 To l.Count - 1
                    result(row, col) = l(col)
                Next
            Next
            Return result
        End Get
    End Property
    Public Sub insert(ByVal atIndex As Integer, Optional ByVal l As layer = Nothing)
        If l Is Nothing Then
            ' The default layer is a Schichtstaerke layer with gamma 5 and h 2, so its g is 2 /
            ' 100 * 5 = 0.1. Its setters run outside serialisation, so the layer is flagged
            ' user-defined.
            l = New layer(layer.LayerTypes.Schichtstaerke)
            l.name = "Neue Schicht"
            l.gamma = 5
            l.h = 2
        End If
        p_list.Insert(atIndex, l)

    End Sub
    Public Function move(ByVal oldIndex As Integer, ByVal newIndex As Integer) As Integer
        ' Returns the index where the item ends up: newIndex if it moved, otherwise oldIndex. With
        ' three layers, move(0, 2) puts the first layer last and returns 2, while move(0, 3)
        ' changes nothing and returns 0. oldIndex must be a valid index.
        move = oldIndex
        If Not newIndex = oldIndex And newIndex >= 0 And newIndex <= p_list.Count - 1 Then
            Dim l As layer = p_list.Item(oldIndex)
            p_list.RemoveAt(oldIndex)
            p_list.Insert(newIndex, l)
            move = newIndex
        End If
    End Function
    Private Function InteriorCellDataToBoolean(dataItem As Object) As Boolean
        Dim dataType As System.Type
        Try
            If dataItem Is Nothing Then Return False

            dataType = dataItem.GetType


            ' A string counts as True when its first letter matches that of
            ' COLUMN7_REPLACEMENT_TRUE, ignoring case. A Boolean passes through. Any other type,
            ' Nothing, or an exception gives False.
            If dataType.Equals(GetType(String)) Then
                If LCase(Left(CStr(dataItem), 1)) = LCase(Left(COLUMN7_REPLACEMENT_TRUE, 1)) Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dataType.Equals(GetType(Boolean)) Then
                Return CBool(dataItem)
            Else
                Return False
            End If
        Catch ex As Exception
            InteriorCellDataToBoolean = False
        End Try
    End Function
    Public Function fromData(ByVal data As Object)
        ' The list is emptied first, so any input that is not a two-dimensional array leaves the
        ' buildup with no layers.
        flush()
        If IsArray(data) Then
            Dim cols As Long
            Try
                ' UBound with dimension 2 throws for a one-dimensional array, and cols = -1 marks
                ' that case.
                cols = UBound(data, 2)
            Catch ex As Exception
                cols = -1
            End Try

            If cols <> -1 Then
                Dim lay As layer
                For r As Integer = LBound(data, 1) To UBound(data, 1)
                    lay = New layer
                    ' Rows are read only when at least ten columns exist, counted from the lower
                    ' bound. Offsets 0 to 7 follow getArray's order, offset 8 is not read, and
                    ' offset 9 selects the layer type.
                    If cols >= LBound(data, 2) + 9 Then
                        With lay
                            .name = data(r, LBound(data, 2))
                            .gamma = data(r, LBound(data, 2) + 1)
                            .b = data(r, LBound(data, 2) + 2)
                            .h = data(r, LBound(data, 2) + 3)
                            .A = data(r, LBound(data, 2) + 4)
                            .e = data(r, LBound(data, 2) + 5)
                            .gDirect = data(r, LBound(data, 2) + 6)
                            .isInterior = InteriorCellDataToBoolean(data(r, LBound(data, 2) + 7))
                            If cols >= LBound(data, 2) + 9 Then
                                ' Any value not listed, including an empty cell, falls back to
                                ' Gewichtsangabe.
                                Select Case data(r, LBound(data, 2) + 9)
                                    Case 1
                                        .layerType = layer.LayerTypes.Gewichtsangabe
                                    Case 2
                                        .layerType = layer.LayerTypes.Schichtstaerke
                                    Case 3
                                        .layerType = layer.LayerTypes.Balkenlage
                                    Case 4
                                        .layerType = layer.LayerTypes.Querschnittslage
                                    Case Else
                                        .layerType = layer.LayerTypes.Gewichtsangabe
                                End Select

                            End If

                        End With
                        ' Rows whose name is blank after trimming are dropped.
                        If Trim(lay.name) <> "" Then add(lay)
                    End If
                Next
            End If
        End If

    End Function
End Class
