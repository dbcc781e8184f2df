using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;

namespace LicenseClientTool
{
    // The features (or catalogs) a licensed product holds, by name.
    public class LicensedItems : List<string>
    {
    }

    // Shows licensed items in a property grid as one line of their names.
    public class LicensedItemsConverter : TypeConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            LicensedItems items = value as LicensedItems;
            if (destinationType == typeof(string) && items != null)
                return string.Join(", ", items.ToArray());
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
