/*
 * Base object for the program's data objects, each with a parent link, a name, a description,
 * modification flags and a modification log. Ancestors are found and their members called by
 * reflection, matching class and member names as strings, so a renamed class or member simply
 * stops matching. Modification flags travel up the parent chain when set. Folder-saving settings
 * are inherited from ancestors when not set locally. Serialize and DeSerialize write and read this
 * shared header in a fixed order.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.BandedGrid;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Docking;
using DevExpress.XtraTab;
namespace Practice
{
    public class MBRObj
    {
        #region Definations
                public enum enum_memberModified_DetectionDemand{Normal,SetToFalse,SetToTrue,NotChanged }

        public object parent;
        /// <summary>
        /// Written first by Serialize and replaced by the stored value in DeSerialize, so after
        /// loading it holds the number the object was saved with.
        /// </summary>
        public int version = 10;//Serialize/DeSerialize以一個版本號來判斷讀入之物件的info內容
        public int randomID;
        public string name = "";
        public string descriptions = "";
        public bool activated = true;
        /// <summary>
        /// Starts true so a new object counts as unsaved; Serialize and DeSerialize clear it.
        /// </summary>
        public bool memberModified = true;
        public bool memberModified_InIndependentFiles = true;
        public ModiLogList modiLogList;

        //in NewSampleRunForm時.就會依此修改fileName
        public bool saveToNewFolder = false;
        /// <summary>
        /// An empty string means not set here; NewFolderToSaveTo then asks the parent.
        /// </summary>
        public string newFolderToSaveTo = "";
        //-------
        //in DatabaseForm時..
        public DevExpress.XtraBars.Docking.DockPanel linkedDockPanel = null;
        public System.Windows.Forms.Form linkedForm = null;
        #endregion Definations
        /// <summary>
        /// Parent may be null for a top-level object; ancestor lookups and flag propagation then
        /// stop at this object.
        /// </summary>
        public MBRObj(object parent)
        {
            this.modiLogList = new ModiLogList(this);
            this.parent = parent;
            this.modiLogList = new ModiLogList(this);

        }
        public static float ConvertObjToFloat(object obj)
        {
            return (float)Convert.ToDouble(obj);
        }
        /// <summary>
        /// Looks only at ancestors, never at this object: returns the parent when its type's simple
        /// name equals className, otherwise repeats the search on the parent if it has a public
        /// Get_ParentObject method, and returns null at the top or at a parent without one. E.g.
        /// from a DetectorDataList, "MainForm" is found however many levels up it sits, as long as
        /// every level between has the method.
        /// </summary>
        public object Get_ParentObject(string className)
        {
            if (parent != null)
            {
                Type ty = parent.GetType();
                if (ty.Name == className)
                    return parent;
                System.Reflection.MethodInfo method = ty.GetMethod("Get_ParentObject");
                if (method == null)//如此,才能無限制往上找"Get_ParentObject"
                {
                    return null;
                }
                else
                {
                    return ty.InvokeMember("Get_ParentObject", System.Reflection.BindingFlags.InvokeMethod, null, parent, new object[] { className });
                }
            }
            return null;
        }
        #region MemberModified and MemberModified_InIndependentFiles
        /// <summary>
        /// Setting the flag also reaches the parent, in one of three ways chosen by this object's
        /// runtime class name.
        /// </summary>
        public bool MemberModified
        {
            get { return memberModified; }
            set
            {
                // A SampleRun passes the value to its parent's MemberModified_InIndependentFiles
                // rather than MemberModified; a parent lacking that property is ignored through
                // the empty catch.
                if (GetType().Name == "SampleRun")//很特殊
                {
                    memberModified = value;
                    if (parent != null)
                    {
                        Type type;
                        type = parent.GetType();
                        try
                        {
                            type.InvokeMember("MemberModified_InIndependentFiles", System.Reflection.BindingFlags.SetProperty, null, parent, new object[] { value });
                        }
                        catch 
                        { 
                        }
                    }
                    return;
                }
                else if (GetType().Name == "Sequence")//很特殊
                {
                    // A Sequence passes the same value, true or false, to its parent's
                    // MemberModified.
                    memberModified = value;
                    Type type;
                    type = parent.GetType();
                    try//for SampleRun.csObjs 內之 Sequence
                    {
                        type.InvokeMember("MemberModified", System.Reflection.BindingFlags.SetProperty, null, parent, new object[] { value });
                    }
                    catch
                    { 
                    }
                    return;
                }

                //所有非SampleRun and Sequence內物件都有以下之述句
                memberModified = value;
                // Other objects always pass true, not value, so clearing a child's flag still
                // marks its parent modified; a parent with no MemberModified member is skipped.
                if (parent != null)
                {
                    Type type = parent.GetType();
                    System.Reflection.MemberInfo[] memberInfo = type.GetMember("MemberModified");
                    if (memberInfo.Length > 0)
                    {
                        type.InvokeMember("MemberModified", System.Reflection.BindingFlags.SetProperty, null, parent, new object[] { true });
                    }
                }
                

            }
        }//public bool MemberModified
        /// <summary>
        /// Only true travels up the chain; false changes this object alone.
        /// </summary>
        public bool MemberModified_InIndependentFiles
        {
            get { return memberModified_InIndependentFiles; }
            set
            {
                memberModified_InIndependentFiles = value;
                if (memberModified_InIndependentFiles == true)
                {
                    if (parent != null)
                    {
                        Type type = parent.GetType();
                        System.Reflection.MemberInfo[] memberInfo = type.GetMember("MemberModified_InIndependentFiles");
                        if (memberInfo.Length > 0)
                        {
                            type.InvokeMember("MemberModified_InIndependentFiles", System.Reflection.BindingFlags.SetProperty, null, parent, new object[] { true });
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Calls the named member on the parent with the given flags and arguments; any failure is
        /// ignored, and nothing happens without a parent.
        /// </summary>
        public void Do_InvokeParentMember(string name, System.Reflection.BindingFlags bindingFlags, System.Reflection.Binder binder, object[] args)
        {
            if (parent != null)
            {
                Type type = parent.GetType();
                try
                {
                    type.InvokeMember(name, bindingFlags, binder, parent, args);
                }
                catch
                { 
                }

            }

        }
        #endregion MemberModified and MemberModified_InIndependentFiles

        #region 適用於NewSampleRunForm時.
        /// <summary>
        /// A local true wins; otherwise the value comes from the parent, which applies the same
        /// rule, so a true set on any ancestor is seen by all its descendants. Failures and a
        /// missing parent give false.
        /// </summary>
        public bool SaveToNewFolder
        {
            get
            {
                if (saveToNewFolder)
                {
                    return saveToNewFolder;
                }
                else
                {
                    if (parent != null)
                    {
                        Type type;
                        type = parent.GetType();
                        try
                        {
                            return (bool)type.InvokeMember("SaveToNewFolder", System.Reflection.BindingFlags.InvokeMethod | System.Reflection.BindingFlags.GetField | System.Reflection.BindingFlags.GetProperty, null, parent, null);
                        }
                        catch { return false;}
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            set
            {
                // Compares with the inherited value, so setting true under an ancestor that
                // already reads true leaves the local field false.
                if (SaveToNewFolder != value)
                {
                    saveToNewFolder = value;
                }
            }
        }//public bool SaveToNewFolder
        /// <summary>
        /// An empty local value defers to the parent's property, climbing the chain until a
        /// non-empty folder is found; failures and a missing parent give an empty string.
        /// </summary>
        public string NewFolderToSaveTo
        {
            get
            {
                if (newFolderToSaveTo != "")
                {
                    return newFolderToSaveTo;
                }
                else
                {
                    if (parent != null)
                    {
                        Type type;
                        type = parent.GetType();
                        try
                        {
                            return (string)type.InvokeMember("NewFolderToSaveTo", System.Reflection.BindingFlags.GetProperty, null, parent, null);
                        }
                        catch { return ""; }
                    }
                    else
                    {
                        return "";
                    }
                }
            }
            set
            {
                if (NewFolderToSaveTo != value)
                {
                    newFolderToSaveTo = value;
                }
            }
        }//public string NewFolderToSaveTo
        #endregion 適用於NewSampleRunForm時.

        #region 適用於DatabaseForm時.
        public DevExpress.XtraBars.Docking.DockPanel LinkedDockPanel
        {
            get
            {
                return linkedDockPanel;
            }
            set
            {
                if (LinkedDockPanel != value)
                {
                    linkedDockPanel = value;
                }
            }
        }//public DevExpress.XtraBars.Docking.DockPanel LinkedDockPanel
        public System.Windows.Forms.Form LinkedForm
        {
            get
            {
                return linkedForm;
            }
            set
            {
                if (LinkedForm != value)
                {
                    linkedForm = value;
                }
            }
        }//public System.Windows.Forms.Form LinkedForm
        #endregion 適用於DatabaseForm時.
        #region 重要的Serialize和DeSerialize
        #region Serialize and DeSerialize
        /// <summary>
        /// Writes version, name, descriptions and the log in this order, which DeSerialize must
        /// match. Clearing MemberModified afterwards goes through its setter, so the parent is
        /// still notified.
        /// </summary>
        public virtual void Serialize(Stream stream, IFormatter formatter)
        {
            formatter.Serialize(stream, version);
            formatter.Serialize(stream, name);
            formatter.Serialize(stream, descriptions);

            modiLogList.Serialize(stream, formatter);
            MemberModified = false;
        }
        /// <summary>
        /// Reads the fields in Serialize's order; the stored version replaces the default of 10.
        /// </summary>
        public virtual bool DeSerialize(Stream stream, IFormatter formatter)
        {
            version = (int)formatter.Deserialize(stream);
            name = (string)formatter.Deserialize(stream);
            descriptions = (string)formatter.Deserialize(stream);

            modiLogList.DeSerialize(stream, formatter);
            MemberModified = false;
            return true;
        }
        #endregion Serialize and DeSerialize
        #region 重要工具
        /// <summary>
        /// Returns bits beginBitIdx through endBitIdx of paramInt, both ends included, shifted down
        /// to start at bit 0. E.g. 22 (binary 10110) with bits 1 to 3 gives binary 011, that is 3.
        /// When beginBitIdx is greater than endBitIdx the loop does not run and 0 is returned.
        /// </summary>
        public static int GetBitRangeToValue(int paramInt, int beginBitIdx, int endBitIdx)
        {
            int MASK_BIT = 1;//值為1 一直在變幻動地位置 
            int MASK_SHITED;
            int paramInt_BIT;
            
            int totalValue = 0;
            for (int i = beginBitIdx; i <= endBitIdx; i++)
            {
                MASK_SHITED = MASK_BIT << i;
                paramInt_BIT = paramInt & MASK_SHITED;
                // A bit is copied only when set, by adding its value at the shifted-down position
                // i - beginBitIdx.
                if (paramInt_BIT == MASK_SHITED)
                {
                    totalValue = totalValue + ((MASK_BIT)<<(i- beginBitIdx));
                }
            }
            return totalValue; 
        }
        #endregion 重要工具
        #endregion 重要的Serialize和DeSerialize
    }//public class MBRObj
}//namespace Practice
