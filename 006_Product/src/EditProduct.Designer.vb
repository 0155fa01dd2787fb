Partial Class EditProduct

#Region " Windows 窗体设计器生成的代码 "

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'EditProduct
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(395, 170)
        Me.Name = "EditProduct"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
