using System;
using Microsoft.VisualBasic.CompilerServices;
namespace VelviRo.CsWinFormsBlackApp
{

[Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class Form1
{
    // FORM esegue DISPOSE per pulire l'elenco dei componenti.
    [System.Diagnostics.DebuggerNonUserCode()]
    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    // Richiesto da Progettazione Windows Form
    private System.ComponentModel.IContainer components;

    // NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    // È possibile modificarla in Progettazione Windows Form.  
    // Non modificarla nell'editor del codice.
    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
        components = new System.ComponentModel.Container();
        var resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
        Update = new Kjs.AppLife.Update.Controller.UpdateController(components);
        BtnUpdate = new DevExpress.XtraEditors.SimpleButton();
        LabelControl1 = new DevExpress.XtraEditors.LabelControl();
        SuspendLayout();
        // 
        // Update
        // 
        Update.ApplicationId = new Guid("00000000-0000-0000-0000-000000000000");
        Update.BypassProxyOnLocal = true;
        Update.PublicKeyToken = resources.GetString("Update.PublicKeyToken");
        Update.UpdateLocation = "http://www.updates.example/update/Updater/Updates/";
        Update.UseHostAssemblyVersion = true;
        // 
        // BtnUpdate
        // 
        BtnUpdate.ImageOptions.SvgImage = VelviRo.My.Resources.Resources.managequeries;
        BtnUpdate.Location = new System.Drawing.Point(12, 12);
        BtnUpdate.Name = "BtnUpdate";
        BtnUpdate.Size = new System.Drawing.Size(238, 96);
        BtnUpdate.TabIndex = 0;
        BtnUpdate.Text = "Verifica aggiornamenti";
        // 
        // LabelControl1
        // 
        LabelControl1.Location = new System.Drawing.Point(15, 117);
        LabelControl1.Name = "LabelControl1";
        LabelControl1.Size = new System.Drawing.Size(232, 13);
        LabelControl1.TabIndex = 1;
        LabelControl1.Text = "Premere il pulsane centrale e seguite le istruzioni";
        // 
        // Form1
        // 
        Appearance.BackColor = System.Drawing.Color.White;
        Appearance.Options.UseBackColor = true;
        ClientSize = new System.Drawing.Size(262, 145);
        Controls.Add(LabelControl1);
        Controls.Add(BtnUpdate);
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "Form1";
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        Text = "JalleRia Cloud Updater";
        ResumeLayout(false);
        PerformLayout();
    }

    internal virtual DevExpress.XtraEditors.SimpleButton BtnUpdate
    {
        get
        {
            return _BtnUpdate;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            EventHandler value1 = BtnUpdate_Click;
            EventHandler value2 = BtnUpdate_CursorChanged;
            DevExpress.XtraEditors.SimpleButton inst = _BtnUpdate;
            if (inst != null)
            {
                inst.Click -= value1;
                inst.CursorChanged -= value2;
            }

            _BtnUpdate = value;
            inst = _BtnUpdate;
            if (inst != null)
            {
                inst.Click += value1;
                inst.CursorChanged += value2;
            }
        }
    }

    internal virtual DevExpress.XtraEditors.LabelControl LabelControl1
    {
        get
        {
            return _LabelControl1;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _LabelControl1 = value;
        }
    }

    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    [System.Runtime.CompilerServices.AccessedThroughProperty("BtnUpdate")]
    private DevExpress.XtraEditors.SimpleButton _BtnUpdate;

    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    [System.Runtime.CompilerServices.AccessedThroughProperty("LabelControl1")]
    private DevExpress.XtraEditors.LabelControl _LabelControl1;

    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    [System.Runtime.CompilerServices.AccessedThroughProperty("Update")]
    private Kjs.AppLife.Update.Controller.UpdateController _Update;

    private Kjs.AppLife.Update.Controller.UpdateController Update
    {
        get
        {
            return _Update;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        set
        {
            _Update = value;
        }
    }
}
}
