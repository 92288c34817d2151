using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing.Design;
using System.Globalization;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Lanvarel.alpha400Net
{
	/// <summary> Элемент выпадающего редактора значения свойства </summary>
	public class DropDownControl : UserControl
	{
		public virtual object Value { get; set; }
	}

	/// <summary> Выпадающий редактор типа COM-порта: устройство и четность </summary>
	public class UartOptControl : DropDownControl
	{
		private CheckedListBox list = new CheckedListBox();

		public UartOptControl(UART_TYPE value)
		{
			list.Dock = DockStyle.Fill;
			list.CheckOnClick = true;
			list.Items.Add(Properties.Resources.IDS_OPT_UART_DEVICE_SCALES);
			list.Items.Add(Properties.Resources.IDS_OPT_UART_DEVICE_SCANER);
			list.Items.Add(Properties.Resources.IDS_OPT_UART_DEVICE_DCONNECT);
			list.Items.Add(Properties.Resources.IDS_OPT_UART_TYPE_PARITY_EVEN);
			list.Items.Add(Properties.Resources.IDS_OPT_UART_TYPE_PARITY_ODD);
			Controls.Add(list);
			Value = value;
		}

		private static readonly UART_TYPE[] flags = {
			UART_TYPE.SCALES, UART_TYPE.SCANER, UART_TYPE.DCONNECT, UART_TYPE.PARITY_EVEN, UART_TYPE.PARITY_ODD };

		public override object Value
		{
			get
			{
				UART_TYPE v = UART_TYPE.NONE;
				for (int i = 0; i < flags.Length; i++)
					if (list.GetItemChecked(i)) v |= flags[i];
				return v;
			}
			set
			{
				for (int i = 0; i < flags.Length; i++)
					list.SetItemChecked(i, (((UART_TYPE)value) & flags[i]) != 0);
			}
		}
	}
}

namespace Lanvarel.alpha400Net.Editors
{
	/// <summary> Раскрываемый объект, свойства которого упорядочены по PropertyOrderAttribute </summary>
	public class PropertySorter : ExpandableObjectConverter
	{
		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection pdc = TypeDescriptor.GetProperties(value, attributes);
			ArrayList orderedProperties = new ArrayList();
			foreach (PropertyDescriptor pd in pdc)
			{
				PropertyOrderAttribute order = (PropertyOrderAttribute)pd.Attributes[typeof(PropertyOrderAttribute)];
				orderedProperties.Add(new PropertyOrderPair(pd.Name, order != null ? order.Order : 0));
			}
			orderedProperties.Sort();
			ArrayList names = new ArrayList();
			foreach (PropertyOrderPair pop in orderedProperties)
				names.Add(pop.Name);
			return pdc.Sort((string[])names.ToArray(typeof(string)));
		}
	}

	/// <summary> Текст "да/нет" логического свойства из BooleanYesNoAttribute </summary>
	[AttributeUsage(AttributeTargets.Property)]
	public class BooleanYesNoAttribute : Attribute
	{
		public BooleanYesNoAttribute(string yes, string no)
		{
			Yes = yes;
			No = no;
		}

		public string Yes { get; private set; }

		public string No { get; private set; }
	}

	public class BooleanTypeConverter : BooleanConverter
	{
		private static BooleanYesNoAttribute Texts(ITypeDescriptorContext context)
		{
			BooleanYesNoAttribute a = context == null || context.PropertyDescriptor == null ? null
				: (BooleanYesNoAttribute)context.PropertyDescriptor.Attributes[typeof(BooleanYesNoAttribute)];
			return a ?? new BooleanYesNoAttribute(Properties.Resources.IDS_YES, Properties.Resources.IDS_NO);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string) && value is bool)
				return (bool)value ? Texts(context).Yes : Texts(context).No;
			return base.ConvertTo(context, culture, value, destinationType);
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			string s = value as string;
			if (s != null)
			{
				if (s == Texts(context).Yes) return true;
				if (s == Texts(context).No) return false;
			}
			return base.ConvertFrom(context, culture, value);
		}
	}

	public class ExpandableObjectToEmptyStringConverter : ExpandableObjectConverter
	{
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string)) return string.Empty;
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	public class ObjectToEmptyStringConverter : TypeConverter
	{
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string)) return string.Empty;
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	public class ArrayToEmptyStringConverter : ArrayConverter
	{
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string)) return string.Empty;
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	/// <summary> Редактор массивов настроек (пользователи, налоги, отделы…) </summary>
	public class ArrayEditor : System.ComponentModel.Design.ArrayEditor
	{
		public ArrayEditor(Type type) : base(type)
		{
		}
	}

	public class KeyboardEditor : UITypeEditor
	{
	}

	public class HeaderLinesEditor : UITypeEditor
	{
	}

	public class DepartmentTypeControlEditor : UITypeEditor
	{
	}

	public class NalogControlEditor : UITypeEditor
	{
	}

	public class AdjustmentControlEditor : UITypeEditor
	{
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			if ((context != null) && (provider != null))
			{
				IWindowsFormsEditorService edSvc = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
				if (edSvc != null)
				{
					AdjustmentControl ctrl = new AdjustmentControl((ADJ_TYPE)value);
					ctrl.Tag = edSvc;
					edSvc.DropDownControl(ctrl);
					value = ctrl.Value;
				}
			}
			return (base.EditValue(context, provider, value));
		}

		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return context != null ? UITypeEditorEditStyle.DropDown : base.GetEditStyle(context);
		}
	}
}
