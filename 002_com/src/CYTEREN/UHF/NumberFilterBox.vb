Namespace CYTEREN.UHF
''' <summary>
''' The selection edges are picLeft.Left + m_iWidth (start) and picRight.Left (exclusive end), in
''' pixels. Dragging moves them freely, and they snap to character boundaries only in
''' CheckSelectControlPos.
''' </summary>
Public Class NumberFilterBox
    '=========================================
    '멤버변수
    Private m_oMouseDownCtrl As PictureBox = Nothing    'MouseDown이 발생한 컨트롤
    Private m_tPoint As Point                           'MouseDown이 발생했을 때의 마우스 Point

    Private m_bIsLSBFirst As Boolean                    'LSB 비트부터 설정 가능여부
    Private m_iMaxLength As Integer = 32                '최대길이
    Private m_szNumber As String                        '번호문자열
    Private m_szNumberFixLen As String                  '번호문자열(길이고정)
    Private m_iStartX As Integer                        '숫자 문자열 X축 시작위치
    Private m_iWidth As Integer                         'half이미지의 너비
    Private m_iEndX As Integer                          '숫자 문자열 X축 끝위치
    Private m_dblCharWidth As Double                    '1문자의 너비
    Private m_bIsNumberInOneBase As Boolean             '번호가 1번부터 시작하는지 여부

    '=========================================
    '외부로 제공하는 Event
    Public Event OnSelectChanged()
    ''' <summary>
    ''' Blocks re-entry when an OnSelectChanged handler sets SelectLength, which would call
    ''' CheckSelectControlPos again.
    ''' </summary>
    Private m_bIsCheckSelectControlPos As Boolean

    '=========================================
    '초기화 처리
    ''' <summary>
    ''' 초기화 처리
    ''' </summary>
    Private Sub MakeNumberView(ByVal bIsKeepSelected As Boolean)
        Dim iLeftImageLeft As Integer
        Dim iRightImageLeft As Integer
        Dim iMaxLength As Integer
        Dim szNumber As String
        Dim iLength As Integer
        Dim szTenNumber As String
        Dim szOneNumber As String
        Dim iCounter As Integer

        'Left관련 설정값 취득
        iLeftImageLeft = picLeft.Left

        'right관련 설정값 취득
        iRightImageLeft = picRight.Left

        iMaxLength = m_iMaxLength

        ' Values below 2 fall back to 32. m_iMaxLength takes the same value, so m_dblCharWidth and
        ' the clamps match the ruler.
        If (iMaxLength < 2) Then
            iMaxLength = &H20
            m_iMaxLength = iMaxLength
        End If

        szNumber = m_szNumber

        ' With no number set, a placeholder is built from repeated digits and stored, so Number
        ' returns it afterwards. For 25 the placeholder is "1234567890123456789012345".
        If szNumber Is Nothing AndAlso iMaxLength > 0 Then
            szNumber = "1234567890"
            For iCounter = 10 To iMaxLength - 1 Step 10
                szNumber = szNumber + "1234567890"
            Next
            szNumber = szNumber.Substring(0, iMaxLength)
            m_szNumber = szNumber
        End If

        iLength = 0
        If szNumber IsNot Nothing Then
            iLength = szNumber.Length
        End If

        ' A shorter number is padded on the left so it ends at the last column. A longer one is
        ' cut at the end to the leftmost iMaxLength characters.
        If iLength < iMaxLength Then
            szNumber = szNumber.PadLeft(iMaxLength, " "c)
        End If

        m_szNumberFixLen = szNumber

        ' In one-base the tens digit sits under the tenth column of each decade. In zero-base it
        ' sits under the first.
        If m_bIsNumberInOneBase Then
            szOneNumber = "1234567890"
            szTenNumber = "0        1"
        Else
            szOneNumber = "0123456789"
            szTenNumber = "0         "
        End If
        For iCounter = 10 To iMaxLength - 1 Step 10
            If m_bIsNumberInOneBase Then
                szOneNumber = szOneNumber + "1234567890"
                ' For iCounter 10 this appends nine spaces and "2", which lands at position 20 of
                ' the one-base ruler.
                szTenNumber = szTenNumber + "         " + CStr((Int(iCounter / 10) + 1) Mod 10)
            Else
                szOneNumber = szOneNumber + "0123456789"
                szTenNumber = szTenNumber + CStr(Int(iCounter / 10) Mod 10) + "         "
            End If
        Next

        ' The loop fills whole decades, so both ruler strings may run past iMaxLength and are cut
        ' to the same length.
        If szOneNumber.Length > iMaxLength Then
            szTenNumber = szTenNumber.Substring(0, iMaxLength)
            szOneNumber = szOneNumber.Substring(0, iMaxLength)
        End If

        If szNumber.Length > iMaxLength Then
            szNumber = szNumber.Substring(0, iMaxLength)
        End If

        ' Only the ruler is reversed, so positions count from the right. The number text keeps its
        ' order.
        If m_bIsLSBFirst Then
            szTenNumber = StrReverse(szTenNumber)
            szOneNumber = StrReverse(szOneNumber)
        End If

        '숫자문자열 설정
        With labTen
            .AutoSize = False
            .Text = szTenNumber
            .AutoSize = True
        End With

        With labOne
            .AutoSize = False
            .Text = szOneNumber
            .AutoSize = True
        End With

        With labNumber
            .AutoSize = False
            .Text = szNumber
            .AutoSize = True
        End With

        With labSelNumber
            .AutoSize = False
            .Text = szNumber
            .AutoSize = True
        End With

        '숫자문자열의 전체높이 설정
        Dim iWidth As Integer = labTen.Height + labOne.Height + labNumber.Height - 6
        m_iWidth = Int(iWidth >> 2) - 1

        picLeft.Size = New Size(m_iWidth, iWidth)        'Width는 배율만큼 작아지므로 2배로 잡아둔다
        picRight.Size = New Size(m_iWidth, iWidth)        'Width는 배율만큼 작아지므로 2배로 잡아둔다
        picLeft.Location = New Point(0, 0)
        ' The marker keeps its full width, but the offset to its edge is 2 less, so its right side
        ' overlaps the first text column.
        m_iWidth -= 2

        m_iStartX = m_iWidth

        With labTen
            .Location = New Point(m_iStartX, 0)
        End With
        With labTen
            ' Each row moves up 1, 2 and 3 pixels to close the gaps the labels leave. labSelNumber
            ' sits one pixel above labNumber and covers it.
            labOne.Location = New Point(m_iStartX, .Top + .Height - 1)
        End With
        With labOne
            labNumber.Location = New Point(m_iStartX, .Top + .Height - 2)
            'labSelNumber는 picRight, picLeft보다 위로 가기 전에만 이동시킨다.
            labSelNumber.Location = New Point(m_iStartX, .Top + .Height - 3)
            labSelNumber.BringToFront()
            ' The pixels between m_iStartX and m_iEndX are split evenly into m_iMaxLength
            ' characters. With 7 and 295 and a length of 32, that is 9 pixels per character.
            m_iEndX = .Left + .Width - 5           'Label역시 Width에 좌우 여백이 있으므로 적당량의 여유를 줘야한다
            picRight.Location = New Point(m_iEndX, 0)
            m_dblCharWidth = (m_iEndX - m_iStartX) / m_iMaxLength
        End With

        ' Old marker positions are clamped into the new ruler so picRight never sits left of
        ' picLeft's edge, then snapped. Without this, as on Load, picLeft stays at 0 and picRight
        ' at m_iEndX, selecting everything, and no event is raised.
        If (bIsKeepSelected) Then
            If (iLeftImageLeft + m_iWidth) < m_iStartX Then
                iLeftImageLeft = m_iStartX - m_iWidth
            ElseIf (iLeftImageLeft + m_iWidth) > m_iEndX Then
                iLeftImageLeft = m_iEndX - m_iWidth
            End If
            picLeft.Left = iLeftImageLeft

            iLeftImageLeft += m_iWidth
            If (iRightImageLeft < iLeftImageLeft) Then
                iRightImageLeft = iLeftImageLeft
            ElseIf (iRightImageLeft > m_iEndX) Then
                iRightImageLeft = m_iEndX
            End If
            picRight.Left = iRightImageLeft

            CheckSelectControlPos()
        End If

        '화면이 겹치는 경우가 있으므로 알맞게 설정해준다
        picLeft.BringToFront()
        picRight.BringToFront()
    End Sub

    '=========================================
    'Load처리
    ''' <summary>
    ''' Load처리
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub NumberFilterBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '초기화 처리
        MakeNumberView(False)
    End Sub

    '=========================================
    '이벤트 처리
    ''' <summary>
    ''' MouseDown이벤트
    ''' </summary>
    Private Sub picLeftAndRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picLeft.MouseDown, picRight.MouseDown
        ' The press offset inside the marker is kept so the marker does not jump under the cursor
        ' while dragging.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_oMouseDownCtrl = CType(sender, PictureBox)
            m_tPoint = New Point(e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' Left.MouseMove이벤트
    ''' </summary>
    Private Sub picLeft_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picLeft.MouseMove
        'Left가 눌린 상태이면 Left위치 변경
        If (m_oMouseDownCtrl IsNot Nothing) AndAlso (m_oMouseDownCtrl Is sender) Then
            'Left를 이동
            Dim tPoint As Point = PointToClient(Control.MousePosition)
            Dim iPos As Integer
            With m_oMouseDownCtrl
                ' The new Left is the cursor X in control coordinates minus the press offset. It
                ' is clamped so the left edge stays between m_iStartX and m_iEndX.
                iPos = tPoint.X - m_tPoint.X

                If (iPos + m_iWidth) < m_iStartX Then
                    iPos = m_iStartX - m_iWidth
                ElseIf (iPos + m_iWidth) > m_iEndX Then
                    iPos = m_iEndX - m_iWidth
                End If

                If iPos < 0 Then
                    iPos = 0
                End If
                .Left = iPos
                'Left가 Right.Left앞으로 나오는 경우 추월해준다
                With picRight
                    ' When the left edge passes the right marker, the right marker is pushed along
                    ' to that edge.
                    If .Left < iPos + m_iWidth Then
                        iPos += m_iWidth
                        If (iPos < m_iStartX) Then
                            iPos = m_iStartX
                        ElseIf (iPos > m_iEndX) Then
                            iPos = m_iEndX
                        End If
                        .Left = iPos
                        .BringToFront()
                    End If
                End With
                '최전면으로 가지고 온다
                .BringToFront()
                .Invalidate()
            End With

            '선택되어 있는 문자열을 표시
            ShowSelectText()
        End If
    End Sub

    ''' <summary>
    ''' Right.MouseMove이벤트
    ''' </summary>
    Private Sub picRight_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picRight.MouseMove
        'Right가 눌린 상태이면 Right위치 변경
        If (m_oMouseDownCtrl IsNot Nothing) AndAlso (m_oMouseDownCtrl Is sender) Then
            'Right를 이동
            Dim tPoint As Point = PointToClient(Control.MousePosition)
            Dim iPos As Integer
            With m_oMouseDownCtrl
                iPos = tPoint.X - m_tPoint.X
                ' When the right marker passes the left edge, the left marker is pulled back so
                ' its edge meets it.
                If (iPos < m_iStartX) Then
                    iPos = m_iStartX
                ElseIf (iPos > m_iEndX) Then
                    iPos = m_iEndX
                End If

                .Left = iPos
                'Right가 Left앞까지 가지고 온 경우 추월해준다
                With picLeft
                    If (.Left + m_iWidth) > iPos Then
                        iPos -= m_iWidth
                        If iPos < m_iStartX Then
                            iPos = m_iStartX - m_iWidth
                        ElseIf iPos > m_iEndX Then
                            iPos = m_iEndX - m_iWidth
                        End If
                        .Left = iPos
                        .BringToFront()
                    End If
                End With

                '최전면으로 가지고 온다
                .BringToFront()
                .Invalidate()
            End With

            '선택되어 있는 문자열을 표시
            ShowSelectText()
        End If
    End Sub

    ''' <summary>
    ''' picLeft와 picRight의 위치관계를 확인하여 값 변경이벤트를 발생시킨다.
    ''' </summary>
    Private Sub CheckSelectControlPos()
        ' This does nothing until MakeNumberView has set m_dblCharWidth. Assigning each position
        ' to itself turns pixels into a rounded character index and back, snapping the marker to a
        ' boundary.
        If (m_iMaxLength > 0) AndAlso (m_dblCharWidth > 0) AndAlso (Not m_bIsCheckSelectControlPos) Then
            m_bIsCheckSelectControlPos = True
            Try
                '범위를 포함한 범위를 구한다
                LeftCharPos = LeftCharPos
                RightCharPos = RightCharPos

                If LeftCharPos > RightCharPos Then
                    LeftCharPos = RightCharPos
                End If

                '선택되어 있는 문자열을 표시
                ShowSelectText()

                '변경처리 실행
                RaiseEvent OnSelectChanged()
            Catch oException As Exception
            End Try
            ' Any exception, including one from an OnSelectChanged handler, is swallowed. The flag
            ' is cleared either way.
            m_bIsCheckSelectControlPos = False
        End If
    End Sub

    ''' <summary>
    ''' MouseUp이벤트
    ''' </summary>
    Private Sub picLeftAndRight_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picLeft.MouseUp, picRight.MouseUp
        '버튼을 떼었으면
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Only the marker that took the MouseDown ends the drag and commits the snapped
            ' selection.
            If (m_oMouseDownCtrl IsNot Nothing) AndAlso (m_oMouseDownCtrl Is sender) Then
                'Left의 위치를 설정하고 없음을 나타낸다.
                m_tPoint = New Point(e.X, e.Y)
                m_oMouseDownCtrl = Nothing

                CheckSelectControlPos()
            End If
        End If
    End Sub

    '=========================================
    'Property
    ''' <summary>
    ''' 숫자의 최대길이(default : 32)
    ''' </summary>
    ''' <value>숫자의 최대길이</value>
    ''' <returns>숫자의 최대길이를 반환한다.</returns>
    Public Property MaxLength() As Integer
        Set(ByVal iValue As Integer)
            m_iMaxLength = iValue
            MakeNumberView(True)
        End Set
        Get
            Return m_iMaxLength
        End Get
    End Property

    ''' <summary>
    ''' LSB 비트부터 설정할것인지 여부(default : False)
    '''  True  : 번호는 뒤에서부터 설정
    ''' False : 번호는 앞에서부터 설정
    ''' </summary>
    ''' <value>LSB 비트부터 설정할것인지 여부</value>
    ''' <returns>LSB 비트부터 설정할것인지 여부를 반환한다.</returns>
    Public Property IsLSBFirst() As Boolean
        Set(ByVal bIsValue As Boolean)
            m_bIsLSBFirst = bIsValue
            MakeNumberView(True)
        End Set
        Get
            Return m_bIsLSBFirst
        End Get
    End Property

    ''' <summary>
    ''' 왼쪽 컨트롤이 현재 선택하고 있는 문자의 위치를 반환
    ''' </summary>
    ''' <value>문자의 위치</value>
    ''' <returns>문자의 위치를 반환</returns>
    Private Property LeftCharPos() As Integer
        Set(ByVal iValue As Integer)
            Dim iLeftPos As Integer

            '범위를 포함한 범위를 구한다
            If iValue < 0 Then
                iValue = 0
            ElseIf iValue > m_iMaxLength Then
                iValue = m_iMaxLength - 1
            End If

            ' The left edge is placed one pixel before the character. With start 7, offset 7 and 9
            ' pixels per character, value 3 gives Left 26, and the getter returns (26 + 7 - 7 + 1)
            ' / 9 = 3.
            iLeftPos = CInt(m_iStartX + Int(iValue * m_dblCharWidth) - m_iWidth - 1)
            If (iLeftPos + m_iWidth) < m_iStartX Then
                iLeftPos = m_iStartX - m_iWidth
            ElseIf (iLeftPos + m_iWidth) > m_iEndX Then
                iLeftPos = m_iEndX - m_iWidth
            End If

            '문자열위치에 따른 컨트롤 처리(문자정렬왼쪽으로 배치)
            picLeft.Left = iLeftPos

            '선택되어 있는 문자열을 표시
            ShowSelectText()
        End Set
        Get
            Dim iValue As Integer
            If m_dblCharWidth <> 0 Then
                ' CInt rounds to the nearest integer, so a marker dropped mid-character snaps to
                ' the closer boundary.
                iValue = CInt((picLeft.Left + m_iWidth - m_iStartX + 1) / m_dblCharWidth)
            End If
            Return iValue
        End Get
    End Property

    ''' <summary>
    ''' 오른쪽 컨트롤이 현재 선택하고 있는 문자의 위치를 반환
    ''' </summary>
    ''' <value>문자의 위치</value>
    ''' <returns>문자의 위치를 반환</returns>
    Private Property RightCharPos() As Integer
        Set(ByVal iValue As Integer)
            Dim iRightPos As Integer

            '범위를 포함한 범위를 구한다
            If iValue < 0 Then
                iValue = 0
            ElseIf iValue > m_iMaxLength Then
                iValue = m_iMaxLength
            End If

            ' The right marker is one pixel after the boundary and is never left of picLeft's
            ' edge. Value 5 gives 7 + 45 + 1 = 53, and the getter returns (53 - 7 - 1) / 9 = 5.
            iRightPos = CInt(m_iStartX + Int(iValue * m_dblCharWidth) + 1)
            If iRightPos < picLeft.Left + m_iWidth Then
                iRightPos = picLeft.Left + m_iWidth
            ElseIf iRightPos > m_iEndX Then
                iRightPos = m_iEndX
            End If

            '문자열위치에 따른 컨트롤 처리(문자정렬왼쪽으로 배치)
            picRight.Left = iRightPos

            '선택되어 있는 문자열을 표시
            ShowSelectText()
        End Set
        Get
            Dim iValue As Integer
            If m_dblCharWidth <> 0 Then
                iValue = CInt((picRight.Left - m_iStartX - 1) / m_dblCharWidth)
            End If
            Return iValue
        End Get
    End Property

    ''' <summary>
    ''' 현재 선택하고 있는 문자열의 시작위치
    ''' 비트로 처리할 경우 비트의 시작위치(MSB가 항상 0이 부여된다)
    ''' </summary>
    ''' <value>문자열의 시작위치</value>
    ''' <returns>문자열의 시작위치를 반환한다.</returns>
    Public Property SelectStart() As Integer
        Set(ByVal iValue As Integer)
            ' Positions are stored 0-based, so a one-base start is reduced by 1 before use.
            If m_bIsNumberInOneBase Then
                iValue = iValue - 1  '내부는 0base
            End If

            '문자열위치에 따른 컨트롤 처리
            If m_bIsLSBFirst Then
                '문자정렬오른쪽으로 배치
                RightCharPos = (m_iMaxLength - iValue)
            Else
                '문자열위치에 따른 컨트롤 처리(문자정렬왼쪽으로 배치)
                LeftCharPos = iValue
            End If
        End Set
        Get
            Dim iValue As Integer
            If m_bIsLSBFirst Then
                iValue = m_iMaxLength - RightCharPos
            Else
                iValue = LeftCharPos
            End If
            If m_bIsNumberInOneBase Then
                iValue += 1  '외부는 1base
            End If
            Return iValue
        End Get
    End Property

    ''' <summary>
    ''' 선택문자의 크기
    ''' </summary>
    ''' <value>문자열의 선택길이</value>
    ''' <returns>문자열의 선택길이를 반환한다.</returns>
    Public Property SelectLength() As Integer
        Set(ByVal iValue As Integer)
            '문자열위치에 따른 컨트롤 처리
            If m_bIsLSBFirst Then
                '문자정렬오른쪽으로 배치
                LeftCharPos = RightCharPos - iValue
            Else
                '문자열위치에 따른 컨트롤 처리(문자정렬왼쪽으로 배치)
                RightCharPos = LeftCharPos + iValue
            End If

            CheckSelectControlPos()
        End Set
        Get
            Return RightCharPos - LeftCharPos
        End Get
    End Property

    '=========================================
    '선택 문자열 표시
    ''' <summary>
    ''' 선택 문자열 표시
    ''' </summary>
    Private Sub ShowSelectText()
        Dim iStart As Integer
        Dim iLength As Integer
        Dim szText As String = Nothing

        ' Before the first MakeNumberView there is no text, and this does nothing.
        If Not m_szNumberFixLen Is Nothing Then
            iStart = LeftCharPos
            iLength = RightCharPos - iStart

            If iLength > 0 Then
                ' Mid is 1-based. A zero or negative length leaves szText Nothing, which clears
                ' the selection label.
                szText = Mid(m_szNumberFixLen, iStart + 1, iLength)
            End If

            'Label설정
            With labSelNumber
                .Text = szText
                ' The blue text starts at the left edge so its characters cover the grey ones in
                ' the same columns.
                .Left = picLeft.Left + m_iWidth
            End With
        End If
    End Sub

    ''' <summary>
    ''' 번호문자열
    ''' </summary>
    ''' <value>번호문자열</value>
    ''' <returns>번호문자열을 반환한다.</returns>
    Public Property Number() As String
        Set(ByVal szValue As String)
            ' Setting Nothing makes MakeNumberView generate and store a placeholder.
            m_szNumber = szValue
            MakeNumberView(True)
        End Set
        Get
            Return m_szNumber
        End Get
    End Property

    ''' <summary>
    ''' 번호가 1번부터 시작하는지 결정.
    ''' </summary>
    ''' <value>번호가 1번부터 시작하는지에 대한 여부.</value>
    ''' <returns>번호가 1번부터 시작하는지에 대한 여부.</returns>
    Public Property IsNumberInOneBase() As Boolean
        Set(ByVal value As Boolean)
            ' Only the ruler digits and the SelectStart conversion change. The stored positions
            ' stay 0-based.
            m_bIsNumberInOneBase = value
            MakeNumberView(True)
        End Set
        Get
            Return m_bIsNumberInOneBase
        End Get
    End Property

End Class
End Namespace
