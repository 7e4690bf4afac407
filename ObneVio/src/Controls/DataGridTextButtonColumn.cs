using System;
using System.Windows.Forms;
using System.Drawing;

namespace ObneVio.Controls
{
	/// <summary>
	/// A Text Column within a DataGriView that has a button capability.
	///		This class is a derivative of the class found at the followng URL on 11 Jan 2006:
	///		http://support.microsoft.com/default.aspx?scid=KB;EN-US;821772&
	/// </summary>
	internal class DataGridTextButtonColumn : DataGridTextBoxColumn
	{
		#region Constructors

		public DataGridTextButtonColumn()
		{
			// The button stays hidden until a writable, visible cell enters edit.
			btnButton.Visible = false;
			btnButton.Text = "...";
			btnButton.Click += new EventHandler(btnButton_Click);
		}

		#endregion

		#region Events

		/// <summary>
		/// Raised when the user clicks on the embedded button.
		/// </summary>
		public event DataGridTextButtonClickHandler ButtonClicked
		{
			add
			{
				this.m_ButtonClicked += value;
			}
			remove
			{
				this.m_ButtonClicked -= value;
			}
		}

		#endregion

		#region Method Overrides

		protected override void Edit(CurrencyManager source, int rowNum, Rectangle bounds, bool readOnly, string instantText, bool cellIsVisible)
		{
			if (readOnly == false)
			{
				Rectangle rcContained = bounds;
				// Narrow the text box by the button width so the button owns the cell's right
				// edge; for bounds X 10, width 100 the text box gets width 76 and the button spans
				// X 86 to 110.
				rcContained.Width -= BUTTON_WIDTH;

				base.Edit(source, rowNum, rcContained, readOnly, instantText, cellIsVisible);

				if (cellIsVisible == true)
				{
					Rectangle rcButton = new Rectangle(bounds.X + bounds.Width - BUTTON_WIDTH, bounds.Y, BUTTON_WIDTH, bounds.Height);
					this.btnButton.Bounds = rcButton;
					m_nRow = rowNum;
					// Reset the colour each time the button is shown for a cell.
					this.btnButton.BackColor = Control.DefaultBackColor;
					btnButton.Visible = true;
				}
				else
				{
					// A row of -1 marks that no visible cell currently owns the button.
					m_nRow = -1;
					btnButton.Visible = false;
				}
 
				if (btnButton.Visible)
				{
					// Repaint the whole cell, button area included, so both parts draw together.
					this.DataGridTableStyle.DataGrid.Invalidate(bounds);
				}
			}
			else
			{
				// Read-only cells keep their full width and never get the button placed over them.
				base.Edit(source, rowNum, bounds, readOnly, instantText, cellIsVisible);
			}
		}

		protected override bool Commit(CurrencyManager dataSource, int rowNum)
		{
			// Hide the button before committing so it does not stay over the cell once editing
			// ends.
			btnButton.Visible = false;
			return base.Commit(dataSource, rowNum);
		}

		protected override void SetDataGridInColumn(DataGrid value)
		{
			base.SetDataGridInColumn(value);
			// Detach from any previous grid first so the single button is a child of at most one
			// grid.
			if (this.btnButton.Parent != null)
				this.btnButton.Parent.Controls.Remove(this.btnButton);
			if (value != null)
				value.Controls.Add(this.btnButton);
		}

		#endregion

		#region Event handlers

		/// <summary>
		/// Raises the ButtonClicked event.
		/// </summary>
		private void btnButton_Click(object sender, EventArgs e)
		{
			DataGridTextBox tb = this.TextBox as DataGridTextBox;
			// The handler receives the current text and the row recorded by the last visible edit.
			DataGridTextBoxClickEventArgs clickedArgs = new DataGridTextBoxClickEventArgs(tb.Text, this.m_nRow);

			// Raise the ButtonClicked delegate
			m_ButtonClicked(this, ref clickedArgs);

			// If the event handler signaled the event to be accepted, update the row's buffered value (without committing).  
			if(clickedArgs.Accept == true)
			{
				// Only a string value replaces the text; any other value leaves the text as it is,
				// but the edit mode change below still applies.
				string answer = clickedArgs.CellValue as string;
				if(answer != null)
				{
					tb.Text = answer;
				}
				// Put the text box into edit mode so the grid treats the new text as a pending
				// edit of this row rather than leaving it untouched.
				tb.IsInEditOrNavigateMode = false;
			}
		}

		#endregion

		#region Fields

		/// <summary>
		/// Width to be used for an embedded button.
		/// </summary>
		private const int BUTTON_WIDTH = 24;

		/// <summary>
		/// The number of the row being buffered.
		/// </summary>
		private int m_nRow = -1;

		/// <summary>
		/// The embedded button.
		/// </summary>
		private Button btnButton = new Button();

		/// <summary>
		/// Delegate to call when the button is clicked. 
		/// </summary>
		DataGridTextButtonClickHandler m_ButtonClicked;

		#endregion
	}

	#region Additional Class Definitions

	/// <summary>
	/// Args passed back to a DataGridTextButtonColumn embedded button's click event.
	/// </summary>
	internal class DataGridTextBoxClickEventArgs : EventArgs
	{
		#region Constructors

		public DataGridTextBoxClickEventArgs()
		{
			m_bAccept = false;
			m_nRow = 0;
			m_oValue = null;
		}

		public DataGridTextBoxClickEventArgs(int nRow)
		{
			m_bAccept = false;
			m_oValue = null;
			m_nRow = nRow;
		}

		public DataGridTextBoxClickEventArgs(object oValue, int nRow)
		{
			m_bAccept = false;
			m_oValue = oValue;
			m_nRow = nRow;
		}
		#endregion

		#region Accessors

		/// <summary>
		/// The value of the cell containing the embedded button.
		/// </summary>
		public object CellValue
		{
			get
			{
				return m_oValue;
			}
			set
			{
				m_oValue = value;
			}
		}

		/// <summary>
		/// Sets whether the value set in the cellvalue field will be buffered into the DataTable upon return from the
		/// button clicked event.
		/// </summary>
		public bool Accept
		{
			get
			{
				return m_bAccept;
			}
			set
			{
				m_bAccept = value;
			}
		}

		/// <summary>
		/// The row number of the buffered cell to operate upon.
		/// </summary>
		public int RowNumber
		{
			get
			{
				return m_nRow;
			}
		}

		#endregion

		#region Fields

		/// <summary>
		/// The value of the buffered cell.
		/// </summary>
		private object m_oValue;
		/// <summary>
		/// Whether the cell editor will process the value set in the EventArgs.
		/// </summary>
		private bool m_bAccept;
		/// <summary>
		/// The row number of the buffered cell.
		/// </summary>
		private int m_nRow;

		#endregion
	}
	#endregion
}
