/*
 * Plain data holder pairing a string ID with a string Name; both properties store and return
 * values unchanged and start null.
 */
namespace albefen.Mappetizer4ArcGIS
{
    public class SearchLayer
    {
        private string _ID;
        public string ID
        {
            get
            {
                return _ID;
            }
            set
            {
                _ID = value;
            }
        }

        private string _Name;
        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                _Name = value;
            }
        }
    }
}
