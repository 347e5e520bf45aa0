''' <summary>
''' clsRebAddr keeps a counter made of a four-digit Blatt, a letter ZN1 and a digit ZN2.
''' clsREBAddrBuilder advances one shared instance and returns that same object from both methods.
''' IncZN adds ZNDelta (10) to ZN2, so each call moves ZN1 on by one letter. From a fresh builder,
''' GetNextBlattAddr gives 0001@0, then GetNextZNAddr gives 0001A0. Moving past Z advances Blatt and
''' restarts at A0.
''' </summary>
Class clsRebAddr
    Public Blatt As Integer
    Public ZN1 As Char
    Public ZN2 As SByte
    Public ZNDelta As Integer
    Public BlattDelta As Integer

    Public Sub New()
        Initialize()
    End Sub

    Public Sub IncBlatt()
        Me.Blatt += Me.BlattDelta
        Me.ZN1 = "@"c
        Me.ZN2 = 0
    End Sub

    Public Sub IncZN()
        Me.ZN2 += Me.ZNDelta
        If Me.ZN2 \ 10 > 0 Then
            Me.ZN1 = ChrW(AscW(Me.ZN1) + 1)
            If Me.ZN1 > "Z" Then
                Me.IncBlatt()
                Me.ZN1 = "A"c
            End If
            Me.ZN2 = Me.ZN2 Mod 10
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0:0000}{1:0}{2:0}", Me.Blatt, Me.ZN1, Me.ZN2)
    End Function

    Private Sub Initialize()
        Me.Blatt = 0
        Me.ZN1 = "@"c
        Me.ZN2 = 0
        Me.BlattDelta = 1
        Me.ZNDelta = 10
    End Sub

End Class

Class clsREBAddrBuilder
    Private Addr As clsRebAddr

    Public Sub New()
        Me.Addr = New clsRebAddr
    End Sub

    Public Function GetNextBlattAddr() As clsRebAddr
        Me.Addr.IncBlatt()
        Return Me.Addr
    End Function

    Public Function GetNextZNAddr() As clsRebAddr
        Me.Addr.IncZN()
        Return Me.Addr
    End Function
End Class
