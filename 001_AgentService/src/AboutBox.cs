using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace Agent_Service
{
    /// <summary>
    /// The dialog that GET /about/ shows.
    /// </summary>
    public class AboutBox : Form
    {
        public AboutBox()
        {
            string product = attribute<AssemblyProductAttribute>().Product;

            Text = "About " + product;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            TopMost = true;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(360, 150);

            // Setting DialogResult on the button makes a click close the modal dialog, and
            // AcceptButton maps Enter to the same click.
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(270, 112), Size = new Size(75, 26) };
            Controls.Add(new Label
            {
                Location = new Point(15, 12),
                Size = new Size(330, 95),
                Text = string.Join(Environment.NewLine, product,
                    "Version " + AppUtils.GetAppVersion(typeof(AboutBox)),
                    attribute<AssemblyCopyrightAttribute>().Copyright,
                    attribute<AssemblyDescriptionAttribute>().Description)
            });
            Controls.Add(ok);
            AcceptButton = ok;
        }

        private static T attribute<T>() where T : Attribute
        {
            return (T)Attribute.GetCustomAttribute(typeof(AboutBox).Assembly, typeof(T));
        }
    }
}
