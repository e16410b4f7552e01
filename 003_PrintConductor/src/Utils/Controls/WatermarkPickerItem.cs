/*
 * Holds one text watermark's settings (text, alignment, offsets, rotation, font, colour and margin
 * handling) as editable properties, and moves them between those properties and a
 * Tp_PrintTextWatermark. InitByCommunicator copies a watermark into the properties and keeps a
 * reference to that object. SaveToIni later writes the properties back into the same object and
 * passes it to its Set method along with the INI file, section and name. SaveToIni therefore
 * relies on InitByCommunicator having run first on this instance. Clone and Assign copy property
 * values from one item to another.
 */
using System;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using KEYS = System.Windows.Input.Key;
using CP = System.Windows.Input.CursorType;
using TaskProcessor.Communicator;
using System.Drawing;

namespace Utils.Controls
{
	public class WatermarkPickerItem : ItemBase
	{
		#region Properties

		private string template;

		public string Text
		{
			get { return template; }
			set { template = value; }
		}

		private Position horPos;

		public Position AlignX
		{
			get { return horPos; }
			set { horPos = value; }
		}

		private Position verPos;

		public Position AlignY
		{
			get { return verPos; }
			set { verPos = value; }
		}

		private int horOffset;

		public int OffsetX
		{
			get { return horOffset; }
			set { horOffset = value; }
		}

		private int verOffset;

		public int OffsetY
		{
			get { return verOffset; }
			set { verOffset = value; }
		}

		private int rotationAngle;

		public int RotationAngle
		{
			get
			{
				return rotationAngle;
			}
			set
			{
				rotationAngle = value;
			}
		}

		private string family;

		public string Family
		{
			get { return family; }
			set { family = value; }
		}

		private decimal size;

		public decimal Size
		{
			get { return size; }
			set
			{
				size = value;
			}
		}

		private bool bold;

		public bool Bold
		{
			get { return bold; }
			set { bold = value; }
		}

		private bool italic;

		public bool Italic
		{
			get { return italic; }
			set { italic = value; }
		}

		private bool underline;

		public bool Underline
		{
			get { return underline; }
			set { underline = value; }
		}

		private bool ignoreHardMarginsOnPage;

		public bool IgnoreHardMarginsOnPage
		{
			get { return ignoreHardMarginsOnPage; }
			set { ignoreHardMarginsOnPage = value; }
		}

		private SolidColorBrush textColor;

		public SolidColorBrush TextColor
		{
			get
			{
				return textColor;
			}
			set
			{
				textColor = value;
			}
		}

		#endregion

		/// <summary>
		/// Keeps wm itself rather than a copy, so later saves change the object the caller passed
		/// in. Font values come from wm.font, and bold is read through IsBold.
		/// </summary>
		internal void InitByCommunicator(Tp_PrintTextWatermark wm)
		{
			this.watermark = wm;
			this.Text = this.watermark.template;
			this.AlignX = this.watermark.horPos;
			this.AlignY = this.watermark.verPos;
			this.OffsetX = this.watermark.horOffset;
			this.OffsetY = this.watermark.verOffset;
			this.RotationAngle = this.watermark.rotationAngle;
			this.IgnoreHardMarginsOnPage = this.watermark.ignoreHardMarginsOnPage;
			this.Family = this.watermark.font.family;
			this.Size = this.watermark.font.size;
			this.Bold = this.watermark.font.IsBold;
			this.Italic = this.watermark.font.italic;
			this.Underline = this.watermark.font.underline;
			// The stored colour is converted by Func.ToColor and wrapped in a new brush. SaveToIni
			// reverses this with Func.ToUint on the brush's Color.
			this.TextColor = new SolidColorBrush(Func.ToColor(this.watermark.font.color));
		}

		/// <summary>
		/// Writes every property back into the watermark kept by InitByCommunicator, then lets that
		/// watermark write itself to the INI file.
		/// </summary>
		public override void SaveToIni(IniFile ini)
		{
			this.watermark.template = this.Text;
			this.watermark.horPos = this.AlignX;
			this.watermark.verPos = this.AlignY;
			this.watermark.horOffset = this.OffsetX;
			this.watermark.verOffset = this.OffsetY;
			this.watermark.rotationAngle = this.RotationAngle;
			this.watermark.ignoreHardMarginsOnPage = this.IgnoreHardMarginsOnPage;
			this.watermark.font.family = this.Family;
			this.watermark.font.size = this.Size;
			// Bold is set through SetBold rather than a field, matching the IsBold read on load.
			this.watermark.font.SetBold(this.Bold);
			this.watermark.font.italic = this.Italic;
			this.watermark.font.underline = this.Underline;
			this.watermark.font.color = Func.ToUint(this.TextColor.Color);
			// The enabled flag is not held by this item. It is read from the INI key <Name> plus
			// the enabled id, which the enabled item before it writes, and is false when the key
			// is absent.
			this.watermark.enabled = ini.GetBool(Section, Name + Const.id_enabled, false, 0);
			// Runs last so that the watermark already holds every updated value, enabled included,
			// when Set writes it under Section and Name.
			this.watermark.Set(ini, Section, Name);
		}
		/// <summary>
		/// Assigned only in InitByCommunicator, so it is null until that method runs.
		/// </summary>
		private Tp_PrintTextWatermark watermark;

		public override ItemBase Clone()
		{
			var copy = new WatermarkPickerItem();
			copy.Assign(this);
			return copy;
		}
		/// <summary>
		/// Base fields are copied first. The typed copy happens only when rhs is a
		/// WatermarkPickerItem, so any other ItemBase passes over its base values only. The
		/// watermark reference is not copied.
		/// </summary>
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);

			var copy = rhs as WatermarkPickerItem;
			if (copy != null)
			{
				this.Text = copy.Text;
				this.AlignX = copy.AlignX;
				this.AlignY = copy.AlignY;
				this.OffsetX = copy.OffsetX;
				this.OffsetY = copy.OffsetY;
				this.RotationAngle = copy.RotationAngle;
				this.IgnoreHardMarginsOnPage = copy.IgnoreHardMarginsOnPage;
				this.Family = copy.Family;
				this.Size = copy.Size;
				this.Bold = copy.Bold;
				this.Italic = copy.Italic;
				this.Underline = copy.Underline;
				// The brush reference is assigned, not duplicated, so both items share one
				// SolidColorBrush object.
				this.TextColor = copy.TextColor;
			}
		}
	}
}
