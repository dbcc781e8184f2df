/*
 * Holds a product's name, expiration date and comment in public fields that are set through
 * write-only properties, plus two LicensedItems collections. ProductConverter is attached as the
 * type converter.
 */
using System.ComponentModel;

namespace LicenseClientTool
{
    [TypeConverter(typeof(ProductConverter))]
    public class Product
    {
        public string name;
        public string expirationDate;
        public string comment;
        /// <summary>
        /// Only features is exposed, through the read-only Features property; catalogs has no
        /// accessor in this class.
        /// </summary>
        LicensedItems features = new LicensedItems();
        LicensedItems catalogs = new LicensedItems();

        public Product()
        {
        }

        public string Name
        {
            set { name = value; }
        }

        public string ExpirationDate
        {
            set { expirationDate = value; }
        }

        public string Comment
        {
            set { comment = value; }
        }

        [TypeConverter(typeof(LicensedItemsConverter))]
        public LicensedItems Features
        {
            get { return features; }
        }
    }
}
