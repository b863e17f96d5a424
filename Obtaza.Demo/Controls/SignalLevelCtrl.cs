namespace Obtaza.Controls
{
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using Obtaza.cyneLin;

    /// <summary>
    /// A signal level with its unit. SignalLevelChanged is raised only when the user commits an
    /// edit of the number (Return or leaving the box) or picks another unit; setting Level raises
    /// nothing.
    /// </summary>
    public partial class SignalLevelCtrl : UserControl
    {
        public event EventHandler SignalLevelChanged;

        /// <summary>
        /// The text last set or committed, so a commit without a change raises nothing.
        /// </summary>
        private string LastText = "";

        public SignalLevelCtrl()
        {
            InitializeComponent();
            cbo_Units.Items.Clear();
            foreach (SignalLevel.LevelSpecification Spec in Enum.GetValues(typeof(SignalLevel.LevelSpecification)))
                cbo_Units.Items.Add(Spec);
            cbo_Units.SelectedIndex = 0;

            // SelectionChangeCommitted comes from the user only, not from the Level setter.
            this.cbo_Units.SelectionChangeCommitted += new EventHandler(this.cbo_Units_SelectionChangeCommitted);
            this.txt_Level.Validating += new CancelEventHandler(this.txt_Level_Validating);
            this.txt_Level.KeyUp += new KeyEventHandler(this.txt_Level_KeyUp);
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public SignalLevel Level
        {
            get
            {
                double Value;
                if (!double.TryParse(txt_Level.Text, out Value))
                    throw new Exception("Invalid signal level");
                return SignalLevel.InRepresentation(Value, (SignalLevel.LevelSpecification)cbo_Units.SelectedItem);
            }
            set
            {
                cbo_Units.SelectedItem = value.Specification;
                txt_Level.Text = value.Value.ToString();
                LastText = txt_Level.Text;
            }
        }

        private void cbo_Units_SelectionChangeCommitted(object sender, EventArgs e)
        {
            if (SignalLevelChanged != null)
                SignalLevelChanged(this, EventArgs.Empty);
        }

        private void txt_Level_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
                Commit();
        }

        private void txt_Level_Validating(object sender, CancelEventArgs e)
        {
            Commit();
        }

        private void Commit()
        {
            if (txt_Level.Text == LastText)
                return;
            LastText = txt_Level.Text;
            if (SignalLevelChanged != null)
                SignalLevelChanged(this, EventArgs.Empty);
        }
    }
}
