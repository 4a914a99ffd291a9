/*
 * Declares one hook that takes an Attribute and returns an Attribute.
 */
using System;

namespace ODataProvider {
    internal interface IJsonAttributeProvider {
        Attribute GetAttribute(Attribute attribute);
    }
}
