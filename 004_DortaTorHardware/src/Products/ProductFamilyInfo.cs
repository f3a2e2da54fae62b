/*
 * Describes a product family by its ID, name and description. It can also hand out the family's
 * web page as an external resource.
 */
using System;
using DortaTor.Common;
using DortaTor.Common.Net;

namespace DortaTor.Hardware.Products
{
    public class ProductFamilyInfo : IHardwareFamilyInfo
    {
        private string _familyID;
        private string _name;
        private string _description;
        private WebResource _familyPage;

        public ProductFamilyInfo(string familyID, string name, string description, WebResource familyPage)
        {
            _familyID = familyID;
            _name = name;
            _description = description;
            _familyPage = familyPage;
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
        public virtual IExternalResource GetExternalResource(Type resourceType)
        {
            // Only a request for exactly the WebResource type returns the page, which may itself
            // be null. A request for a derived type or any other type gets null.
            if (resourceType.Equals(typeof(WebResource))) return _familyPage;
            return null;
        }
        #endregion
    }
}
