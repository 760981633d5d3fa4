' Keeps a sorted list of values with no duplicates and drives a TrackBar so that each thumb
' position selects one of them. Add inserts each value at its ascending place and sets the bar's
' Maximum to the last index, while Clear empties the list and disables the bar. The Value property
' translates between a list item and a bar position, mirroring the index when the sort order is
' Descending, so position 0 then stands for the largest item. MoveFirstValue, MoveNextValue and
' MoveLastValue step the bar and keep the end-of-values flag that IsEndOfValues reports.
Namespace CYTEREN.UHF
Public Class TrackBarEx(Of ItemValueType)
    Private m_oTrackBar As TrackBar
    Private m_oItemValueList As New List(Of ItemValueType)
    ''' <summary>
    ''' Set only by MoveNextValue when it cannot step past Maximum; every Move call clears it first.
    ''' </summary>
    Private m_bIsEndOfValues As Boolean
    ''' <summary>
    ''' Affects only how bar positions map to list indexes; the list itself is kept ascending in
    ''' either order.
    ''' </summary>
    Private m_iSortOrder As System.Windows.Forms.SortOrder = System.Windows.Forms.SortOrder.Ascending

    Public Sub New(ByVal oTrackBar As TrackBar, ByVal iSortOrder As System.Windows.Forms.SortOrder)
        m_oTrackBar = oTrackBar
        m_iSortOrder = iSortOrder
        ' Clear puts the bar into its empty, disabled state, so a Nothing bar fails here.
        Clear()
    End Sub

    Public Sub New(ByVal oTrackBar As TrackBar)
        m_oTrackBar = oTrackBar
        m_iSortOrder = System.Windows.Forms.SortOrder.Ascending
        Clear()
    End Sub

    Public Sub Add(ByVal NewValue As ItemValueType)
        With m_oItemValueList
            Dim bIsAdd As Boolean = False
            Dim iCounter As Integer
            ' The list is scanned in order and the value goes before the first larger item, so the
            ' list stays ascending; an equal item ends the scan without inserting. Comparisons are
            ' late-bound through Object, so the type must support = and < at run time. Example:
            ' adding 4 to [1,3,5] inserts at index 2, giving [1,3,4,5] and Maximum 3.
            For iCounter = 0 To .Count - 1
                '먼저 같은 것을 찾으면 추가 안한다.
                If CObj(NewValue) = CObj(.Item(iCounter)) Then
                    ' bIsAdd here means the value is already handled, so the duplicate is not
                    ' appended below.
                    bIsAdd = True
                    Exit For
                ElseIf CObj(NewValue) < CObj(.Item(iCounter)) Then
                    bIsAdd = True
                    .Insert(iCounter, NewValue)
                    Exit For
                End If
            Next
            If Not bIsAdd Then
                .Add(NewValue)
            End If

            iCounter = .Count
            If iCounter > 0 Then
                With m_oTrackBar
                    ' One item gives Maximum 0, so the bar has exactly one position per item.
                    .Maximum = iCounter - 1
                    .Enabled = True
                End With
            End If
        End With
    End Sub

    Public Sub AddRange(ByVal NewValues As ItemValueType())
        If Not NewValues Is Nothing Then
            Dim iCounter As Integer
            For iCounter = 0 To NewValues.Length - 1
                Add(NewValues(iCounter))
            Next
        End If
    End Sub

    Public Sub AddRange(ByVal NewValueList As List(Of ItemValueType))
        If Not NewValueList Is Nothing Then
            Dim iCounter As Integer
            For iCounter = 0 To NewValueList.Count - 1
                Add(NewValueList.Item(iCounter))
            Next
        End If
    End Sub

    Public Sub Clear()
        m_oItemValueList.Clear()
        With m_oTrackBar
            .Minimum = 0
            ' Leaves Maximum at 1 while the list is empty; Value reads Nothing until an item is
            ' added.
            .Maximum = 1
            .Value = 0
            .Enabled = False
        End With
    End Sub

    Public ReadOnly Property FirstValue() As ItemValueType
        Get
            Dim Value As ItemValueType = Nothing
            If Not m_oItemValueList Is Nothing AndAlso m_oItemValueList.Count > 0 Then
                Value = m_oItemValueList.Item(0)
            End If
            Return Value
        End Get
    End Property

    Public ReadOnly Property LastValue() As ItemValueType
        Get
            Dim Value As ItemValueType = Nothing
            If Not m_oItemValueList Is Nothing AndAlso m_oItemValueList.Count > 0 Then
                With m_oItemValueList
                    Value = .Item(.Count - 1)
                End With
            End If
            Return Value
        End Get
    End Property

    Public Sub MoveFirstValue()
        m_bIsEndOfValues = False
        With m_oTrackBar
            .Value = .Minimum
        End With
    End Sub

    Public Sub MoveNextValue()
        m_bIsEndOfValues = False
        Dim iValue As Integer
        With m_oTrackBar
            iValue = .Value
            iValue = iValue + 1
            ' At the last position the bar stays put and the flag is raised, so a loop that calls
            ' MoveNextValue and then checks IsEndOfValues stops after visiting the final value.
            If iValue > .Maximum Then
                iValue = .Maximum
                m_bIsEndOfValues = True
            End If
            .Value = iValue
        End With
    End Sub

    Public Sub MoveLastValue()
        m_bIsEndOfValues = False
        With m_oTrackBar
            .Value = .Maximum
        End With
    End Sub

    Public ReadOnly Property IsEndOfValues() As Boolean
        Get
            If Not m_bIsEndOfValues Then
                If m_oItemValueList Is Nothing Then
                    m_bIsEndOfValues = True
                End If
            End If
            Return m_bIsEndOfValues
        End Get
    End Property

    Public ReadOnly Property SortOrder() As System.Windows.Forms.SortOrder
        Get
            Return m_iSortOrder
        End Get
    End Property

    Public Property Value() As ItemValueType
        Set(ByVal NewValue As ItemValueType)
            With m_oItemValueList
                If .Count > 0 Then
                    Dim iIndex As Integer
                    Dim bIsFind As Boolean
                    ' Finds the first item not less than the new value, so a value falling between
                    ' items snaps up to the next larger one.
                    For iIndex = 0 To .Count - 1
                        If CObj(NewValue) <= CObj(.Item(iIndex)) Then
                            bIsFind = True
                            Exit For
                        End If
                    Next
                    If bIsFind Then
                        If m_iSortOrder = System.Windows.Forms.SortOrder.Descending Then
                            ' Mirrors the index for Descending: with [1,3,5], setting 4 finds
                            ' index 2 and puts the bar at 3-2-1 = 0, which the getter maps back to
                            ' 5.
                            iIndex = .Count - iIndex - 1
                            If (iIndex < 0) Then
                                iIndex = 0
                            End If
                        End If
                        If iIndex > 0 Then
                            m_oTrackBar.Value = iIndex
                        Else
                            m_oTrackBar.Value = 0
                        End If
                    Else
                        ' A value above every item goes to the end that shows the largest item:
                        ' Maximum when ascending, Minimum when descending.
                        With m_oTrackBar
                            If m_iSortOrder = System.Windows.Forms.SortOrder.Descending Then
                                .Value = .Minimum
                            Else
                                .Value = .Maximum
                            End If
                        End With
                    End If
                End If
            End With
        End Set
        Get
            Dim oValue As ItemValueType = Nothing
            With m_oItemValueList
                Dim iIndex As Integer = m_oTrackBar.Value
                If .Count > 0 Then
                    If m_iSortOrder = System.Windows.Forms.SortOrder.Descending Then
                        ' Same mirroring as the setter, so both directions agree on which bar
                        ' position shows which item.
                        iIndex = .Count - iIndex - 1
                        If (iIndex < 0) Then
                            iIndex = 0
                        End If
                    End If
                    oValue = m_oItemValueList.Item(iIndex)
                End If
            End With
            Return oValue
        End Get
    End Property
End Class
End Namespace
