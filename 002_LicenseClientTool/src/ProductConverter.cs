using System;
using System.ComponentModel;
using System.Globalization;

namespace LicenseClientTool
{
    // Shows a licensed product in a property grid by its name and expiration date, expandable to its features.
    public class ProductConverter : ExpandableObjectConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            Product product = value as Product;
            if (destinationType == typeof(string) && product != null)
                return product.name + " (expires " + product.expirationDate + ")";
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
