/*
 * Supplies small static helpers for reading and writing element values and attributes, and for
 * managing namespace declarations on LINQ to XML trees. The sequence-based Value and attribute
 * accessors act only on the first element of the sequence; when it is empty they return null or do
 * nothing. Namespace declarations made by CreateNamespaceAttribute carry their XNamespace as an
 * annotation. RemoveNamespaceAttributes uses that annotation to strip declarations already in
 * scope and to collect the rest into a shared list, and the nested closure bundles that method's
 * arguments so it can be applied item by item.
 */
namespace My

{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;
    using System.Xml.Linq;

    [System.Diagnostics.DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)]
    internal sealed partial class InternalXmlHelper
    {
        /// <summary>
        /// The private constructor keeps the class from being instantiated; its public members are
        /// all static.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private InternalXmlHelper()
        {
        }

        /// <summary>
        /// The loop returns on its first pass, so only the first element's Value is read; an empty
        /// sequence gives null.
        /// </summary>
        [SpecialName]
        public static string get_Value(IEnumerable<XElement> source)
        {
            foreach (XElement element in source)
            {
                return element.Value;
            }
            return null;
        }

        /// <summary>
        /// The break limits the write to the first element; an empty sequence leaves everything
        /// unchanged.
        /// </summary>
        [SpecialName]
        public static void set_Value(IEnumerable<XElement> source, string value)
        {
            foreach (XElement element in source)
            {
                element.Value = value;
                break;
            }
        }

        /// <summary>
        /// Casting the attribute to string yields null when the first element has no such
        /// attribute.
        /// </summary>
        [SpecialName]
        public static string get_AttributeValue(IEnumerable<XElement> source, XName name)
        {
            foreach (XElement element in source)
            {
                return (string) element.Attribute(name);
            }
            return null;
        }

        /// <summary>
        /// Only the first element is changed; passing a null value removes the attribute, as
        /// SetAttributeValue does.
        /// </summary>
        [SpecialName]
        public static void set_AttributeValue(IEnumerable<XElement> source, XName name, string value)
        {
            foreach (XElement element in source)
            {
                element.SetAttributeValue(name, value);
                break;
            }
        }

        [SpecialName]
        public static string get_AttributeValue(XElement source, XName name)
        {
            return (string) source.Attribute(name);
        }

        [SpecialName]
        public static void set_AttributeValue(XElement source, XName name, string value)
        {
            source.SetAttributeValue(name, value);
        }

        /// <summary>
        /// A null value produces no attribute at all, rather than an attribute with empty text.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public static XAttribute CreateAttribute(XName name, object value)
        {
            if (value == null)
            {
                return null;
            }
            return new XAttribute(name, RuntimeHelpers.GetObjectValue(value));
        }

        /// <summary>
        /// The annotation marks the declaration as one made here; RemoveNamespaceAttributes ignores
        /// any declaration that lacks it.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public static XAttribute CreateNamespaceAttribute(XName name, XNamespace ns)
        {
            XAttribute attribute = new XAttribute(name, ns.NamespaceName);
            attribute.AddAnnotation(ns);
            return attribute;
        }

        /// <summary>
        /// Sends an XElement to the element overload and any other sequence to the overload taking
        /// a sequence; null and all other values are returned as given.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public static object RemoveNamespaceAttributes(string[] inScopePrefixes, XNamespace[] inScopeNs, List<XAttribute> attributes, object obj)
        {
            if (obj != null)
            {
                XElement element = obj as XElement;
                if (element != null)
                {
                    return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, element);
                }
                IEnumerable enumerable = obj as IEnumerable;
                if (enumerable != null)
                {
                    return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, enumerable);
                }
            }
            return obj;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public static XElement RemoveNamespaceAttributes(string[] inScopePrefixes, XNamespace[] inScopeNs, List<XAttribute> attributes, XElement e)
        {
            if (e == null)
            {
                return e;
            }
            // The next attribute is read before any removal, so the walk can go on after the
            // current one is detached.
            XAttribute currentAttribute = e.FirstAttribute;
            while (currentAttribute != null)
            {
                XAttribute nextAttribute = currentAttribute.NextAttribute;
                if (currentAttribute.IsNamespaceDeclaration)
                {
                    XNamespace attributeNs = currentAttribute.Annotation<XNamespace>();
                    string localName = currentAttribute.Name.LocalName;
                    if ((object) attributeNs != null)
                    {
                        if ((inScopePrefixes != null) && (inScopeNs != null))
                        {
                            // The two arrays are parallel: the prefix at index i is bound to the
                            // namespace at the same index.
                            for (int i = 0; i <= inScopePrefixes.Length - 1; i++)
                            {
                                string prefix = inScopePrefixes[i];
                                XNamespace scopeNs = inScopeNs[i];
                                // A matching prefix ends the check. The declaration is dropped if
                                // it binds the same namespace, since it adds nothing, and kept in
                                // place if it binds a different one. For example, with prefix "a"
                                // in scope for urn:x, xmlns:a="urn:x" is removed while
                                // xmlns:a="urn:y" stays.
                                if (localName.Equals(prefix))
                                {
                                    if (attributeNs == scopeNs)
                                    {
                                        currentAttribute.Remove();
                                    }
                                    currentAttribute = null;
                                    break;
                                }
                            }
                        }
                        if (currentAttribute != null)
                        {
                            if (attributes != null)
                            {
                                // Declarations already gathered in the list are compared the same
                                // way, by local name and annotated namespace.
                                for (int j = 0; j <= attributes.Count - 1; j++)
                                {
                                    XAttribute originalAttribute = attributes[j];
                                    string originalName = originalAttribute.Name.LocalName;
                                    XNamespace originalNs = originalAttribute.Annotation<XNamespace>();
                                    if ((object) originalNs != null)
                                    {
                                        if (localName.Equals(originalName))
                                        {
                                            if (attributeNs == originalNs)
                                            {
                                                currentAttribute.Remove();
                                            }
                                            currentAttribute = null;
                                            break;
                                        }
                                    }
                                }
                            }
                            // A declaration matched nowhere is detached from the element and
                            // appended to the list. Later elements that declare the same prefix
                            // and namespace then drop theirs in the loop above.
                            if (currentAttribute != null)
                            {
                                currentAttribute.Remove();
                                attributes.Add(currentAttribute);
                            }
                        }
                    }
                }
                currentAttribute = nextAttribute;
            }
            return e;
        }

        /// <summary>
        /// Keeps one set of scope arrays and one shared attribute list, so the same removal can be
        /// applied to many items in turn.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never), System.Diagnostics.DebuggerNonUserCode()]
        private sealed class RemoveNamespaceAttributesClosure
        {
            private readonly string[] m_inScopePrefixes;
            private readonly XNamespace[] m_inScopeNs;
            private readonly List<XAttribute> m_attributes;

            [EditorBrowsable(EditorBrowsableState.Never)]
            internal RemoveNamespaceAttributesClosure(string[] inScopePrefixes, XNamespace[] inScopeNs, List<XAttribute> attributes)
            {
                this.m_inScopePrefixes = inScopePrefixes;
                this.m_inScopeNs = inScopeNs;
                this.m_attributes = attributes;
            }

            /// <summary>
            /// Items that are not elements pass through unchanged.
            /// </summary>
            [EditorBrowsable(EditorBrowsableState.Never)]
            internal object ProcessObject(object obj)
            {
                XElement element = obj as XElement;
                if (element != null)
                {
                    return InternalXmlHelper.RemoveNamespaceAttributes(this.m_inScopePrefixes, this.m_inScopeNs, this.m_attributes, element);
                }
                return obj;
            }

            [EditorBrowsable(EditorBrowsableState.Never)]
            internal XElement ProcessXElement(XElement elem)
            {
                return InternalXmlHelper.RemoveNamespaceAttributes(this.m_inScopePrefixes, this.m_inScopeNs, this.m_attributes, elem);
            }
        }
    }
}
