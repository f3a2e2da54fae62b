/*
 * Holds the fixed identity of a peripheral hardware family: an ID, a display name and a
 * description. All three are set once in the constructor and exposed read-only.
 */
using System;
using DortaTor.Common;

namespace DortaTor.Hardware.Peripheral
{
    public class PeripheralFamilyInfo : IHardwareFamilyInfo
    {
        private string _familyID;
        private string _name;
        private string _description;

        public PeripheralFamilyInfo(string familyID, string name, string description)
        {
            _familyID = familyID;
            _name = name;
            _description = description;
        }

        #region ~ IHardwareFamilyInfo ~
        public string FamilyID
        {
            get { return _familyID; }
        }

        public string Name
        {
            get { return _name; }
        }

        public string Description
        {
            get { return _description; }
        }
        #endregion

        #region ~ IExternalResourceProvider ~
        /// <summary>
        /// Supplies no external resource of any type and returns null for every request, unless a
        /// subclass overrides this method.
        /// </summary>
        public virtual IExternalResource GetExternalResource(Type resourceType)
        {
            return null;
        }
        #endregion
    }
}
