<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MouseShift
    Inherits System.Windows.Forms.Form

    'フォームのオーバーライドは dispose を実行してコンポーネント一覧をクリーンアップします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(488, 236)
        Me.Label1.Text = "［マウスドラッグ（部分拡大）］" & vbCrLf &
            "　図の上で左ボタンを押したまま矩形を描き、「選択領域を拡大しますか？」に「はい」と答えると、" &
            "矩形内の要素だけを拡大して描きます。矩形内に要素がなければ「拡大する要素がありません！」と表示します。" & vbCrLf & vbCrLf &
            "［Shift＋マウスドラッグ（回転）］" & vbCrLf &
            "　Shiftキーを押したままドラッグすると回転します（キーを離すと終了）。縦横とも50画素以下のドラッグは無視します。" & vbCrLf &
            "　・図の上端または下端の帯（高さの20%）の中で横にドラッグ：Ｚ軸回りに回転（50画素で3°）" & vbCrLf &
            "　・図の左端または右端の帯（幅の20%）の中で縦にドラッグ：水平軸回りに回転（50画素で3°）" & vbCrLf &
            "　・それ以外の場所：視線の回りに、図の中心を回るドラッグの向きと角度で回転" & vbCrLf & vbCrLf &
            "［ボタン］" & vbCrLf &
            "　ホーム：Ｚ軸回り30°回転した初期の向きに戻します。" & vbCrLf &
            "　全要素描画：拡大、材料指定、面切断で消えた要素をすべて戻して描きます。" & vbCrLf &
            "　再描画：設定値と面切断を反映して描き直します。" & vbCrLf &
            "　標準に設定：視点の距離倍率、高さ倍率、線幅を標準値にします。" & vbCrLf &
            "　標準・全画面切換：標準の大きさと全画面を切り換えます（設定は保存されます）。"
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.Wheat
        Me.Button1.Location = New System.Drawing.Point(220, 256)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 24)
        Me.Button1.Text = "閉じる"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'MouseShift
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(520, 292)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Name = "MouseShift"
        Me.Text = "マウス操作の説明"
        Me.ResumeLayout(False)
    End Sub
End Class
