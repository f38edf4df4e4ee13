' Records per-label flags that ThemeManager.ApplyOne reads when recolouring. Muted labels get the
' Muted or NavMuted foreground, and custom labels are left entirely alone. The flags live in
' ConditionalWeakTables, so marking a label does not keep it alive, and an entry disappears once
' its label is collected.
Option Strict On
Option Explicit On

''' <summary> Semantic colour helpers for labels. Results read live colour
''' from ThemeManager.Current.</summary>
Public NotInheritable Class LabelStyle
    Private Shared ReadOnly _muted As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Label, Object)
    Private Shared ReadOnly _custom As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Label, Object)

    Private Sub New()
    End Sub

    Public Shared Sub SetMuted(ByVal l As Label)
        ' ConditionalWeakTable.Add throws on an existing key, so the entry is removed first. This
        ' makes repeated calls harmless.
        _muted.Remove(l)
        _muted.Add(l, True)
        ' The colour is applied now; later theme switches recolour the label through ApplyOne.
        l.ForeColor = ThemeManager.Current.Muted
    End Sub

    Public Shared Function IsMuted(ByVal l As Label) As Boolean
        Dim tag As Object = Nothing
        ' Only the key's presence matters; the stored True is never read.
        Return _muted.TryGetValue(l, tag)
    End Function

    Public Shared Sub SetCustom(ByVal l As Label)
        _custom.Remove(l)
        _custom.Add(l, True)
    End Sub

    Public Shared Function IsCustom(ByVal l As Label) As Boolean
        Dim tag As Object = Nothing
        Return _custom.TryGetValue(l, tag)
    End Function
End Class
