/*
 * Pairs an MVFieldInfo with a selection flag, so a field can be marked chosen or not, with plain
 * read/write properties and no change notification.
 */
using albefen.Mappetizer4ArcGIS.Core.Attributes;
using Microsoft.VisualBasic;
namespace albefen.Mappetizer4ArcGIS
{
	public class SelectableFieldInfo
	{
		private bool _IsSelected;
		private MVFieldInfo _FieldInfo;
		
		public SelectableFieldInfo()
		{
		}
		
		public bool IsSelected
		{
			get
			{
				return _IsSelected;
			}
			set
			{
				_IsSelected = value;
			}
		}
		
		public MVFieldInfo FieldInfo
		{
			get
			{
				return _FieldInfo;
			}
			set
			{
				_FieldInfo = value;
			}
		}
	}
}
