/*
 * Base form that, once shown, sets its icon, becomes owned by the first open form, sets a
 * center-parent start position and applies the user's saved settings, which it saves again on
 * closing.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using ELLARIO.Utility.WinForms.Settings;

namespace MelbeLia
{
	public class StandardForm : Form
	{
		#region Constructor and Form Handlers

		public StandardForm()
		{
			FormClosing +=
				Form_FormClosing;
			Shown +=
				Form_Shown;
		}

		private void Form_Shown( object sender, EventArgs e )
		{
			Icon = Company.Icon;
			if ( !DesignMode )
				// Needed so the form only shows up once on the task bar
				if ( Application.OpenForms.Count > 0 )
					if ( Application.OpenForms[0] != this )
						Owner = Application.OpenForms[0];
			StartPosition = FormStartPosition.CenterParent;

			#region Get user settings

			// ApplySettings takes a ref Form, and this cannot be passed by ref, so a local is
			// needed.
			var myForm = ( Form ) this;
			FormSettingsManager.ApplySettings
				( ref myForm );
			#endregion Get user settings
		}

		private void Form_FormClosing( object sender, EventArgs e )
		{
			try
			{
				FormSettingsManager.SaveSettings
					( this );
			}
			catch
			{
			}
		}

		#endregion
	}
}
