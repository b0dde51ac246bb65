' Counts down a millisecond budget using Environment.TickCount, for polling loops. Timeout or
' Reset must start the countdown, since a new instance has no budget left and reports a timeout on
' its first check. Each IsTimeout call subtracts the time since the previous call. WaitTimeout
' adds a 1 ms sleep and pumps the message queue about every 200 ms.
Option Strict On
Option Explicit On

Friend Class clsTimeout
  Const DELAY_DOEVENTS_TIME As Integer = 200
  Private m_lBeginTime As Integer
  Private m_lCalcTimeout As Integer
  Private m_lTimeout As Integer
  Private m_lDoEventTimer As Integer

  Public Sub New()
    MyBase.New()
    Me.m_lBeginTime = System.Environment.TickCount
    Me.m_lTimeout = 1000
  End Sub
  Public Property Timeout() As Integer
    Get
      Timeout = Me.m_lTimeout
    End Get
    Set(ByVal Value As Integer)
      Me.m_lBeginTime = System.Environment.TickCount
      Me.m_lTimeout = Value
      Me.m_lCalcTimeout = Me.m_lTimeout
      Me.m_lDoEventTimer = 0
    End Set
  End Property
  ''' <summary>
  ''' TickCount is signed and wraps from the largest Integer to the smallest, and the branches keep
  ''' the delta right across that and across -1 to 0. For example, a start of -10 and a reading of 5
  ''' give 15. Cases the branches can't place, and any arithmetic error, count as expired.
  ''' </summary>
  Public ReadOnly Property IsTimeout() As Boolean
    Get
      Dim bIsError As Boolean
      On Error GoTo ErrHandler
      Dim bIsTimeout As Boolean = True
      Dim iDeltaTime As Integer
      Dim lLastCheckTime As Integer
      lLastCheckTime = System.Environment.TickCount
      Dim lLastCheckTimeDelta As Integer
      If lLastCheckTime < 0 Then
        If Me.m_lBeginTime < 0 Then
          lLastCheckTimeDelta = (lLastCheckTime And &H7FFFFFFF) - (Me.m_lBeginTime And &H7FFFFFFF)
        Else
          lLastCheckTimeDelta = (lLastCheckTime And &H7FFFFFFF) - Me.m_lBeginTime
          If lLastCheckTimeDelta < 0 Then
            lLastCheckTimeDelta += &H7FFFFFFF
          Else
            lLastCheckTimeDelta = &H7FFFFFFF
          End If
        End If
      Else
        If Me.m_lBeginTime < 0 Then
          lLastCheckTimeDelta = Me.m_lBeginTime And &H7FFFFFFF
          If lLastCheckTimeDelta > lLastCheckTime + 1 Then
            lLastCheckTimeDelta = &H7FFFFFFF - lLastCheckTimeDelta + 1 + lLastCheckTime
          Else
            lLastCheckTimeDelta = &H7FFFFFFF
          End If
        Else
          lLastCheckTimeDelta = lLastCheckTime - Me.m_lBeginTime
        End If
      End If
      iDeltaTime = Math.Abs(lLastCheckTimeDelta)
      If Me.m_lCalcTimeout > iDeltaTime Then
        Me.m_lCalcTimeout -= iDeltaTime
      Else
        Me.m_lCalcTimeout = 0
      End If
      If Me.m_lCalcTimeout > 0 Then
        bIsTimeout = False
      End If
      If iDeltaTime >= DELAY_DOEVENTS_TIME Then
        Me.m_lDoEventTimer = DELAY_DOEVENTS_TIME
      Else
        If Me.m_lDoEventTimer >= DELAY_DOEVENTS_TIME Then
          Me.m_lDoEventTimer = DELAY_DOEVENTS_TIME
        Else
          Me.m_lDoEventTimer += iDeltaTime
        End If
      End If
ErrExit:
      ' Moving the base on every check makes each call measure only the time since the previous
      ' call.
      Me.m_lBeginTime = System.Environment.TickCount

      IsTimeout = bIsTimeout
      Exit Property
ErrHandler:
      If Not bIsError Then
        bIsError = True
        Resume ErrExit
      End If
      Resume Next
    End Get
  End Property
  Public Sub Reset()
    Me.m_lBeginTime = System.Environment.TickCount
    Me.m_lCalcTimeout = Me.m_lTimeout
    Me.m_lDoEventTimer = 0
  End Sub
  Public Function WaitTimeout(Optional ByVal bIsNonDoEvents As Boolean = False) As Boolean
    Threading.Thread.Sleep(1)
    Dim bIsTimeout As Boolean = Me.IsTimeout
    If Not bIsTimeout Then
      If Me.m_lDoEventTimer >= DELAY_DOEVENTS_TIME Then
        System.Windows.Forms.Application.DoEvents()
        ' With bIsNonDoEvents True, the time spent inside DoEvents isn't charged to the countdown.
        If bIsNonDoEvents Then
          Me.m_lBeginTime = System.Environment.TickCount
        End If
        Me.m_lDoEventTimer = 0
      End If
    End If
    WaitTimeout = bIsTimeout
  End Function

End Class
