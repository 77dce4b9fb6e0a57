/*
 * Builds the About dialog in code: the assembly's product attribute supplies both the first label
 * and the window title, and the second label shows the assembly version. The fixed border and the
 * absent minimize and maximize boxes keep the dialog's size.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace OfficeLinkPPT
{
    /// <summary>
    /// The About dialog: the product's name, the assembly's version and a button that closes it.
    /// </summary>
    public class FrmAboutMe : Form
    {
        public FrmAboutMe()
        {
            Assembly asm = Assembly.GetExecutingAssembly();
            AssemblyProductAttribute product = (AssemblyProductAttribute)Attribute.GetCustomAttribute(asm, typeof(AssemblyProductAttribute));

            Label lblProduct = new Label();
            lblProduct.Text = product.Product;
            lblProduct.SetBounds(20, 20, 260, 24);
            Label lblVersion = new Label();
            lblVersion.Text = "Version " + asm.GetName().Version;
            lblVersion.SetBounds(20, 50, 260, 24);
            Button btnOK = new Button();
            btnOK.Text = "OK";
            // When the dialog is shown modally, clicking OK closes it with DialogResult.OK;
            // AcceptButton makes Enter do the same.
            btnOK.DialogResult = DialogResult.OK;
            btnOK.SetBounds(200, 90, 80, 28);

            Controls.AddRange(new Control[] { lblProduct, lblVersion, btnOK });
            AcceptButton = btnOK;
            Text = "About " + product.Product;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ClientSize = new System.Drawing.Size(300, 130);
        }
    }
}
