/*
 * Immutable pair of a choice token and its description, built either from managed strings or from
 * native character pointers.
 */
namespace WeldeMex.Aceit.AceEngine
{
    public class ChoiceItem
    {
        #region Constructors
        public ChoiceItem(string Token, string Desc)
        {
            mToken = Token;
            mDesc = Desc;
        }

        /// <summary>
        /// Each pointer is read as a null-terminated 8-bit string and copied into a new managed
        /// string, so the item keeps no link to the native buffers.
        /// </summary>
        unsafe public ChoiceItem(sbyte* Token, sbyte* Desc)
        {
            mToken = new string(Token);
            mDesc = new string(Desc);
        }
        #endregion

        #region Fields
        string mToken;
        string mDesc;
		#endregion
		
		#region Properties
		public string Token 
        {
            get
            {
                return mToken;
            }
        }

        public string Desc
        {
            get
            {
                return mDesc;
            }
        }
		#endregion
    }

    
}
