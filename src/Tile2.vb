''' <summary>
''' Holds the state of one grid cell: a terrain code, a heat value, a Placeable flag, a list of
''' occupying unit slot indexes, a list of target ids and a lock with one holder. Units enter and
''' leave through AddOccupant and RemoveOccupant, which keep the occupied flag in step with the
''' list. SelectTargets and SortOccupants read each listed index back into a Unit2 array and rank
''' occupants by gauge fraction. Reset with a terrain must run before any list method, because a
''' default structure has no lists. As a structure, a tile changes only when reached as an array
''' element or variable, and a copy still shares both lists.
''' </summary>
Friend Structure Tile2
    Private _occupied As Boolean
    Private _locked As Boolean
    Friend Placeable As Boolean
    Private _terrain As Integer
    Private _heat As Integer
    ''' <summary>
    ''' Unit slot indexes stored as boxed Integers, several per cell if need be. SelectTargets and
    ''' SortOccupants use each entry as an index into the Unit2 array they are given.
    ''' </summary>
    Private _occupants As ArrayList
    Private _sourceId As Integer
    ''' <summary>
    ''' Ids are never duplicated, because AddTarget skips an id that is already present.
    ''' </summary>
    Private _targets As ArrayList
    ''' <summary>
    ''' Full reset for a cell of the given terrain. The source id keeps its old value.
    ''' </summary>
    Public Sub Reset(ByVal terrain As Integer)
        _locked = False
        _occupied = False
        Placeable = False
        _terrain = terrain
        _heat = 0
        _occupants = New ArrayList
        _targets = New ArrayList
    End Sub
    ''' <summary>
    ''' Keeps terrain, heat and Placeable, and clears occupancy, lock and targets.
    ''' </summary>
    Public Sub Reset()
        _locked = False
        _occupied = False
        _occupants = New ArrayList
        _targets = New ArrayList
    End Sub
    Public Sub SetTerrain(ByVal terrain As Integer)
        _terrain = terrain
    End Sub
    Public Function GetTerrain() As Integer
        Return _terrain
    End Function
    Public Function IsLocked() As Boolean
        Return _locked
    End Function
    Public Function GetSourceId() As Integer
        Return _sourceId
    End Function
    Public Function HasTargets() As Boolean
        If _targets.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub AddTarget(ByVal id As Integer)
        If _targets.IndexOf(id) = -1 Then
            _targets.Add(id)
        End If
    End Sub
    ''' <summary>
    ''' ArrayList.Remove takes out only the first match and does nothing when the id is absent.
    ''' </summary>
    Public Sub RemoveTarget(ByVal id As Integer)
        _targets.Remove(id)
    End Sub
    Public Function GetTargets() As Integer()
        Return _targets.ToArray(GetType(Integer))
    End Function
    ''' <summary>
    ''' Returns the live list, not a copy, so edits by the caller change this cell's occupants
    ''' without updating the occupied flag.
    ''' </summary>
    Public Function GetOccupants() As ArrayList
        Return _occupants
    End Function
    ''' <summary>
    ''' Filters the occupants by ActionType according to mode, ranks them by gauge progress and
    ''' returns their slot indexes in ranked order.
    ''' </summary>
    Public Function SelectTargets(ByVal units() As Unit2, ByVal mode As Integer, ByVal unused As Integer) As Integer()
        Dim result() As Integer
        Dim keys() As Double
        Dim ids As New ArrayList
        Dim values As New ArrayList
        Dim id, i As Integer
        Select Case mode
            Case 4
                For i = 0 To _occupants.Count - 1
                    id = Integer.Parse(_occupants(i).ToString)
                    If units(id).GetActionType() = 4 Then
                        ids.Add(id)
                        ' The key is the gauge fraction minus a millionth per slot index. The
                        ' ascending sort therefore puts the least advanced unit first, and on
                        ' equal fractions the higher slot index first. A unit without a gauge
                        ' reads 1 of 2, a fraction of 0.5.
                        values.Add(units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
                    End If
                Next
            Case 2
                For i = 0 To _occupants.Count - 1
                    id = Integer.Parse(_occupants(i).ToString)
                    If units(id).GetActionType() = 2 Then
                        ids.Add(_occupants(i))
                        values.Add(units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
                    End If
                Next
            ' Mode 1 keeps ActionType 1 units at half gauge or more, keyed by minus their fraction
            ' so the most advanced lead. After them come ActionType 3 units below half, least
            ' advanced first. With A (type 1, 3/4), B (type 3, 1/4) and C (type 1, 2/4) the keys
            ' are -0.75, 0.25 and -0.5, so the order is A, C, B.
            Case 1
                For i = 0 To _occupants.Count - 1
                    id = Integer.Parse(_occupants(i).ToString)
                    If units(id).GetActionType() = 1 Then
                        If units(id).GetGauge() / units(id).GetMaxGauge() >= 0.5 Then
                            ids.Add(_occupants(i))
                            values.Add(-units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
                        End If
                    ElseIf units(id).GetActionType() = 3 AndAlso units(id).GetGauge() / units(id).GetMaxGauge() < 0.5 Then
                        ids.Add(_occupants(i))
                        values.Add(units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
                    End If
                Next
            ' Mode 3 mirrors mode 1. It keeps ActionType 1 units below half and ActionType 3 units
            ' at half or more.
            Case 3
                For i = 0 To _occupants.Count - 1
                    id = Integer.Parse(_occupants(i).ToString)
                    If units(id).GetActionType() = 1 Then
                        If units(id).GetGauge() / units(id).GetMaxGauge() < 0.5 Then
                            ids.Add(_occupants(i))
                            values.Add(-units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
                        End If
                    ElseIf units(id).GetActionType() = 3 AndAlso units(id).GetGauge() / units(id).GetMaxGauge() >= 0.5 Then
                        ids.Add(_occupants(i))
                        values.Add(units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
                    End If
                Next
        End Select
        ' When nothing matches, including under an unknown mode, the result is the single entry -1
        ' rather than an empty array.
        If ids.Count = 0 OrElse values.Count = 0 Then
            Return New Integer() {-1}
        End If
        result = ids.ToArray(GetType(Integer))
        keys = values.ToArray(GetType(Double))
        ' Sorts the keys ascending and moves each id along with its key.
        Array.Sort(Of Double, Integer)(keys, result)
        Return result
    End Function
    ''' <summary>
    ''' Rewrites the occupant list in place using the same key as SelectTargets. Gauges 10/20 and
    ''' 15/20 give keys near 0.5 and 0.75, so the order is least advanced first, or most advanced
    ''' first when ascending is False.
    ''' </summary>
    Public Sub SortOccupants(ByVal units() As Unit2, ByVal ascending As Boolean)
        If IsOccupied() = False Then
            Exit Sub
        End If
        Dim order() As Integer
        Dim keys() As Double
        Dim ids As New ArrayList
        Dim values As New ArrayList
        Dim id, i As Integer
        'あらかじめ速度値を計算する
        For Each id In _occupants
            ids.Add(id)
            values.Add(units(id).GetGauge() / units(id).GetMaxGauge() - units(id).GetSlotIndex() * 0.000001)
        Next
        order = ids.ToArray(GetType(Integer))
        keys = values.ToArray(GetType(Double))
        Array.Sort(Of Double, Integer)(keys, order)
        If ascending = False Then
            Array.Reverse(order)
        End If
        For i = 0 To _occupants.Count - 1
            _occupants(i) = order(i)
        Next
    End Sub
    Private Shared _rnd As New Random()
    Public Function PickRandomOccupant() As Integer
        ' Needs at least one occupant: Next(0) returns 0, and index 0 of an empty list fails. A
        ' single Random is shared by every tile.
        Return Integer.Parse(_occupants(_rnd.Next(_occupants.Count)).ToString)
    End Function
    Public Function IsOccupied() As Boolean
        Return _occupied
    End Function
    ''' <summary>
    ''' Stores the GetSlotIndex value, which SelectTargets and SortOccupants then use as an index
    ''' into units. It must therefore equal the unit's index there. No duplicate check is made.
    ''' </summary>
    Public Function AddOccupant(ByVal unit As Unit2) As Integer
        _occupants.Add(unit.GetSlotIndex())
        _occupied = True
        Return _terrain
    End Function
    Public Sub RemoveOccupant(ByVal unit As Unit2)
        If _occupied = False Then Exit Sub
        ' Removes one entry for the slot. The occupied flag drops only once the list is empty.
        _occupants.Remove(unit.GetSlotIndex())
        If _occupants.Count = 0 Then
            _occupied = False
        End If
    End Sub
    ''' <summary>
    ''' The first caller holds the lock until Unlock and leaves its GetSlotId value as the source id.
    ''' </summary>
    Public Function TryLock(ByVal unit As Unit) As Boolean
        If _locked Then
            Return False
        End If
        _locked = True
        _sourceId = unit.GetSlotId()
        Return True
    End Function
    ''' <summary>
    ''' The source id is kept, so GetSourceId still reports the last holder.
    ''' </summary>
    Public Sub Unlock()
        _locked = False
    End Sub
    Public Function GetHeat() As Integer
        Return _heat
    End Function
    Public Sub SetHeat(ByVal heat As Integer)
        _heat = heat
    End Sub
End Structure
