namespace DortaTor.Memory.Factories
{
    using System;
    using System.Xml.Linq;
    using DortaTor.Memory.Maps;

    /// <summary>An object read from or tied to an XML element of the given name.</summary>
    public interface IXmlObject
    {
        string ElementName { get; }
    }

    /// <summary>Builds an object from its XML element.</summary>
    public interface IXmlObjectFactory<T> : IXmlObject
    {
        T GenerateObject(XElement objectElement);
    }

    /// <summary>Builds a map component, with the factory of its documentation.</summary>
    public interface IMapComponentFactory<T> : IXmlObjectFactory<T>
    {
        IXmlObjectFactory<MapComponentDocumentation> DocumentationFactory { get; }
    }

    /// <summary>Builds a map component that refers to the bit fields of a map set beforehand.</summary>
    public interface IBitFieldDependentFactory<T> : IMapComponentFactory<T>
    {
        GenericMap<BitField> BitFieldMap { get; set; }
    }
}
