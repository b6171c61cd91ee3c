<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCancelacion
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCancelacion))
        btnCancelar = New Button()
        SuspendLayout()
        ' 
        ' btnCancelar
        ' 
        resources.ApplyResources(btnCancelar, "btnCancelar")
        btnCancelar.Name = "btnCancelar"
        btnCancelar.UseVisualStyleBackColor = True
        ' 
        ' frmCancelacion
        ' 
        resources.ApplyResources(Me, "$this")
        AutoScaleMode = AutoScaleMode.Font
        ControlBox = False
        Controls.Add(btnCancelar)
        Name = "frmCancelacion"
        ShowIcon = False
        SizeGripStyle = SizeGripStyle.Hide
        ResumeLayout(False)

    End Sub

    Friend WithEvents btnCancelar As Button
End Class
