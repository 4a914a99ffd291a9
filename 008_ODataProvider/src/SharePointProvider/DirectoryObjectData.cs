/*
 * Holds two small data containers: DirectoryObjectData keeps a directory object's names, flags,
 * index and version, and DualStringTable keeps two string lists read by position. In
 * DirectoryObjectData every setter raises the changed flag, except SetGroupDisplayName, which can
 * also clear it; SetForced records the forced flag before handing on to SetReadOnly. Both classes
 * clone with MemberwiseClone, so a clone shares its PathBuilder or StringList objects with the
 * original.
 */
using System;


namespace SharePointProvider
{

	#region DirectoryObjectData 

    /// <summary>
    /// Holds the properties of a directory object; setting a property marks the object as changed.
    /// </summary>
    internal sealed class DirectoryObjectData : System.ICloneable
    {
        /// <summary>
        /// Text properties live in PathBuilder objects created in the constructor, and every getter
        /// and setter goes through them.
        /// </summary>
        PathBuilder name;
        PathBuilder description;
        PathBuilder loginName;
        PathBuilder ownerIdentifier;
        PathBuilder groupDisplayName;
        /// <summary>
        /// Starts true in the constructor, so a new object counts as changed before any setter
        /// runs.
        /// </summary>
        bool changed;
		bool domainGroup;
		bool siteAdmin;
		bool hidden;
        bool enabled;
        bool readOnly;
        /// <summary>
        /// Set only by SetForced and never cleared within this class.
        /// </summary>
        bool forced;


		Int32 index;
		Int32 version;

        #region Accessors

        /// <summary>
        /// Constructor.
        /// </summary>
        public DirectoryObjectData()
        {
            name = new PathBuilder();
            description = new PathBuilder();
            loginName = new PathBuilder();
            ownerIdentifier = new PathBuilder();
            groupDisplayName = new PathBuilder();
            changed = true;
            domainGroup = false;
            index = 0;
            siteAdmin = false;
            hidden = false;
            // enabled is the only flag that starts true; the others start false.
            enabled = true;
            readOnly = false;
            forced = false;
            version = 0;
        }

        public string GetName() 
        {
            return name.e();
        }

        public string GetDescription() 
        {
            return description.e();
        }

        public string GetLoginName() 
        {
            return loginName.e();
        }

        public bool IsDomainGroup() 
        {
            return domainGroup;
        }

        public Int32 GetIndex() 
        {
            return index;
        }

        public string GetOwnerIdentifier() 
        {
            return ownerIdentifier.e();
        }

        public bool IsSiteAdmin() 
        {
            return siteAdmin;
        }

        public string GetGroupDisplayName() 
        {

            return groupDisplayName.e();
        }

        public bool IsHidden() 
        {
            return hidden;
        }

        public bool IsEnabled() 
        {
            return enabled;
        }

        public bool IsReadOnly() 
        {
            return readOnly;
        }

        public void SetName(string value) 
        {
            changed = true;
            name.e(value);
        }

        public void SetDescription(string value) 
        {
            changed = true;
            description.e(value);
        }

        public void SetLoginName(string value) 
        {
            changed = true;
            loginName.e(value);
        }

        public void SetDomainGroup(bool value) 
        {
            changed = true;
            domainGroup = value;
        }

        public void SetIndex(Int32 value) 
        {
            changed = true;
            index = value;
        }

        public void SetOwnerIdentifier(string value) 
        {
            changed = true;
            ownerIdentifier.e(value);
        }

        public void SetSiteAdmin(bool value) 
        {
            changed = true;
            siteAdmin = value;
        }

        /// <summary>
        /// Sets the group display name; the object counts as changed only when the name is empty.
        /// </summary>
        public void SetGroupDisplayName(string value) 
        {
            // A call with "" sets changed to true; a call with "Admins" sets it to false and drops
            // a change marked by earlier setters.
            changed = GetTextLength(value) == 0;
            groupDisplayName.e(value);
        }

        public void SetHidden(bool value) 
        {
            changed = true;
            hidden = value;
        }

        public void SetReadOnly(bool value) 
        {
            changed = true;
            readOnly = value;               
        }

        /// <summary>
        /// Sets the read-only flag and marks it as forced.
        /// </summary>
        public void SetForced(bool value) 
        {
            // forced is raised first; SetReadOnly then stores the value and marks the object
            // changed.
            forced = true;
            SetReadOnly(value);
        }

        public void SetEnabled(bool value) 
        {
            changed = true;
            enabled = value;
        }

        public void SetVersion(Int32 value) 
        {
            changed = true;
            version = value;
        }

        #endregion

        public Int32 GetTextLength(string text) 
        {
            // A null text throws NullReferenceException here, so SetGroupDisplayName needs a
            // non-null value.
            return text.Length;
        }      
   
        public object Clone()
        {
            // Shallow copy: the clone's PathBuilder fields refer to the same objects as the
            // original's, so a setter on one changes the text seen by both.
            return MemberwiseClone();
        }
    }

    #endregion



    #region DualStringTable  

    /// <summary>
    /// Holds two string lists that are read by position.
    /// </summary>
    internal sealed class DualStringTable : System.ICloneable
    {
        /// <summary>
        /// The two lists are independent; nothing here keeps their counts equal.
        /// </summary>
        private StringList leftItems;
        private StringList rightItems;

        public DualStringTable()
        {
            leftItems = new StringList();
            rightItems = new StringList();
        }

        /// <summary>
        /// Returns the left item at the position, or an empty string when the position is out of range.
        /// </summary>
        public string GetLeftItem(Int32 position) 
        {
            // Positions 0 through count - 1 return the stored item; with 3 items, both -1 and 3
            // give an empty string.
            if(position > -1 && position < leftItems.D())
            return (string)leftItems.q(position);                    
            return "";
        }

        /// <summary>
        /// Returns the right item at the position, or an empty string when the position is out of range.
        /// </summary>
        public string GetRightItem(Int32 position) 
        {
            if(position > -1 && position < rightItems.D())
            return (string)rightItems.q(position);         
            return "";
        }

        public Int32 GetLeftCount() 
        {

            return leftItems.D();
        }

        public void ClearBoth() 
        {
            leftItems.u();
            rightItems.u();
        }

        public object Clone()
        {
            // Shallow copy: the clone and the original share both StringList objects, so ClearBoth
            // on either empties both.
            return MemberwiseClone();
        }

    }
    #endregion 
}
