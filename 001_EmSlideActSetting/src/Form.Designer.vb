<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Private mainMenu1 As System.Windows.Forms.MainMenu

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.btn_Setting = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        Me.btn_Uninstall = New System.Windows.Forms.Button()
        Me.txt_ViewStyle = New System.Windows.Forms.TextBox()
        Me.txt_ViewStyleParam = New System.Windows.Forms.TextBox()
        Me.txt_ControlStyle = New System.Windows.Forms.TextBox()
        Me.txt_ControlStyleParam = New System.Windows.Forms.TextBox()
        Me.txt_InputStyle = New System.Windows.Forms.TextBox()
        Me.txt_InputStyleParam = New System.Windows.Forms.TextBox()
        Me.btn_ViewStyle = New System.Windows.Forms.Button()
        Me.btn_ControlStyle = New System.Windows.Forms.Button()
        Me.btn_InputStyle = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btn_Setting
        '
        Me.btn_Setting.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.btn_Setting.Location = New System.Drawing.Point(75, 168)
        Me.btn_Setting.Name = "btn_Setting"
        Me.btn_Setting.Size = New System.Drawing.Size(72, 16)
        Me.btn_Setting.TabIndex = 0
        Me.btn_Setting.Text = "設定"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.btn_Cancel.Location = New System.Drawing.Point(153, 168)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(72, 16)
        Me.btn_Cancel.TabIndex = 1
        Me.btn_Cancel.Text = "キャンセル"
        '
        'btn_Uninstall
        '
        Me.btn_Uninstall.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.btn_Uninstall.Location = New System.Drawing.Point(87, 2)
        Me.btn_Uninstall.Name = "btn_Uninstall"
        Me.btn_Uninstall.Size = New System.Drawing.Size(138, 17)
        Me.btn_Uninstall.TabIndex = 2
        Me.btn_Uninstall.Text = "設定をアンインストール"
        '
        'txt_ViewStyle
        '
        Me.txt_ViewStyle.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txt_ViewStyle.Location = New System.Drawing.Point(13, 35)
        Me.txt_ViewStyle.Name = "txt_ViewStyle"
        Me.txt_ViewStyle.Size = New System.Drawing.Size(163, 16)
        Me.txt_ViewStyle.TabIndex = 3
        '
        'txt_ViewStyleParam
        '
        Me.txt_ViewStyleParam.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txt_ViewStyleParam.Location = New System.Drawing.Point(64, 52)
        Me.txt_ViewStyleParam.Name = "txt_ViewStyleParam"
        Me.txt_ViewStyleParam.Size = New System.Drawing.Size(161, 16)
        Me.txt_ViewStyleParam.TabIndex = 4
        '
        'txt_ControlStyle
        '
        Me.txt_ControlStyle.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txt_ControlStyle.Location = New System.Drawing.Point(13, 83)
        Me.txt_ControlStyle.Name = "txt_ControlStyle"
        Me.txt_ControlStyle.Size = New System.Drawing.Size(163, 16)
        Me.txt_ControlStyle.TabIndex = 5
        '
        'txt_ControlStyleParam
        '
        Me.txt_ControlStyleParam.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txt_ControlStyleParam.Location = New System.Drawing.Point(64, 100)
        Me.txt_ControlStyleParam.Name = "txt_ControlStyleParam"
        Me.txt_ControlStyleParam.Size = New System.Drawing.Size(161, 16)
        Me.txt_ControlStyleParam.TabIndex = 6
        '
        'txt_InputStyle
        '
        Me.txt_InputStyle.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txt_InputStyle.Location = New System.Drawing.Point(13, 133)
        Me.txt_InputStyle.Name = "txt_InputStyle"
        Me.txt_InputStyle.Size = New System.Drawing.Size(163, 16)
        Me.txt_InputStyle.TabIndex = 7
        '
        'txt_InputStyleParam
        '
        Me.txt_InputStyleParam.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txt_InputStyleParam.Location = New System.Drawing.Point(64, 150)
        Me.txt_InputStyleParam.Name = "txt_InputStyleParam"
        Me.txt_InputStyleParam.Size = New System.Drawing.Size(161, 16)
        Me.txt_InputStyleParam.TabIndex = 8
        '
        'btn_ViewStyle
        '
        Me.btn_ViewStyle.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.btn_ViewStyle.Location = New System.Drawing.Point(183, 35)
        Me.btn_ViewStyle.Name = "btn_ViewStyle"
        Me.btn_ViewStyle.Size = New System.Drawing.Size(42, 15)
        Me.btn_ViewStyle.TabIndex = 9
        Me.btn_ViewStyle.Text = "参照"
        '
        'btn_ControlStyle
        '
        Me.btn_ControlStyle.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.btn_ControlStyle.Location = New System.Drawing.Point(183, 83)
        Me.btn_ControlStyle.Name = "btn_ControlStyle"
        Me.btn_ControlStyle.Size = New System.Drawing.Size(42, 15)
        Me.btn_ControlStyle.TabIndex = 10
        Me.btn_ControlStyle.Text = "参照"
        '
        'btn_InputStyle
        '
        Me.btn_InputStyle.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.btn_InputStyle.Location = New System.Drawing.Point(183, 133)
        Me.btn_InputStyle.Name = "btn_InputStyle"
        Me.btn_InputStyle.Size = New System.Drawing.Size(42, 15)
        Me.btn_InputStyle.TabIndex = 11
        Me.btn_InputStyle.Text = "参照"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(13, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(199, 10)
        Me.Label1.Text = "VewStyle (閉じたときの動作)"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.Location = New System.Drawing.Point(13, 120)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(199, 10)
        Me.Label2.Text = "InputStyle(キーボード時の動作)"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.Location = New System.Drawing.Point(13, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(199, 10)
        Me.Label3.Text = "ControlStyle(方向キー時の動作)"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.Location = New System.Drawing.Point(13, 55)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 10)
        Me.Label4.Text = "パラメータ"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.Location = New System.Drawing.Point(13, 103)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(45, 10)
        Me.Label5.Text = "パラメータ"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.Location = New System.Drawing.Point(13, 153)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(45, 10)
        Me.Label6.Text = "パラメータ"
        '
        'Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_InputStyle)
        Me.Controls.Add(Me.btn_ControlStyle)
        Me.Controls.Add(Me.btn_ViewStyle)
        Me.Controls.Add(Me.txt_InputStyleParam)
        Me.Controls.Add(Me.txt_InputStyle)
        Me.Controls.Add(Me.txt_ControlStyleParam)
        Me.Controls.Add(Me.txt_ControlStyle)
        Me.Controls.Add(Me.txt_ViewStyleParam)
        Me.Controls.Add(Me.txt_ViewStyle)
        Me.Controls.Add(Me.btn_Uninstall)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_Setting)
        Me.Menu = Me.mainMenu1
        Me.Name = "Form"
        Me.Text = "EmSlideActSetting"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btn_Setting As System.Windows.Forms.Button
    Friend WithEvents btn_Cancel As System.Windows.Forms.Button
    Friend WithEvents btn_Uninstall As System.Windows.Forms.Button
    Friend WithEvents txt_ViewStyle As System.Windows.Forms.TextBox
    Friend WithEvents txt_ViewStyleParam As System.Windows.Forms.TextBox
    Friend WithEvents txt_ControlStyle As System.Windows.Forms.TextBox
    Friend WithEvents txt_ControlStyleParam As System.Windows.Forms.TextBox
    Friend WithEvents txt_InputStyle As System.Windows.Forms.TextBox
    Friend WithEvents txt_InputStyleParam As System.Windows.Forms.TextBox
    Friend WithEvents btn_ViewStyle As System.Windows.Forms.Button
    Friend WithEvents btn_ControlStyle As System.Windows.Forms.Button
    Friend WithEvents btn_InputStyle As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label

End Class
