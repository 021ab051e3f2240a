using System;
using System.ComponentModel;
using System.Runtime.Serialization.Formatters.Binary;
using System.Resources;

namespace Practice
{
	// 最小可為 selected object 的物件 of selected object list:
	[Serializable]
	public class SelectedObject : MBRObj
	{
		// constructors:
		public SelectedObject(object parent) : base(parent)
		{
		}
		/// <summary>
		/// usage names which kind of object selectedObject holds, from the values listed beside the
		/// field.
		/// </summary>
		public SelectedObject(object parent, object selectedObject, string usage) : base(parent)
		{
			this.selectedObject = selectedObject;
			this.usage = usage;
		}

		// fields:
		public object selectedObject = null;//occurrences sample context, calibration raw data (calibration curve), peak table (reference table)
		public string usage = "";//"occurrences_sampleContext", "CalibrationRawData", "ReferenceTable"
		/// <summary>
		/// Together the three context objects locate one occurrence; for other usages they can stay
		/// null.
		/// </summary>
		public object contextObject_0 = null;// the contextObject_#'s are used to identify the occurrence
		public object contextObject_1 = null;// For occurrence: contextObject_0 = group; contextObject_1 = sample; contextObject_2 = occurrence.
		public object contextObject_2 = null;

		// methods:	
		// relayed from selectedObjectList:
		public virtual void OnRecordChanged()
		{
			// An object not yet placed in a list has no owner, so the change notice is dropped.
			if(OwnerList != null)
			{
				// Reports the change as an item change at this object's current position in its
				// owner.
				OwnerList.OnRecordChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, OwnerList.IndexOf(this)));
			}
		}
		// properties:
		internal virtual SelectedObjectList OwnerList
		{
			get
			{
				return ownerList;
			}
			set
			{
				ownerList = value;
			}
		}
		// private fields:
		private SelectedObjectList ownerList = null;
	}
}
