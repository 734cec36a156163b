/*
 * Extension methods over LINQ to XML elements that read typed values from elements and attributes
 * located by XPath, and that create, set, replace or remove nodes. The typed Get, GetAttr and
 * Optional readers all take their parser from the private Converters table, keyed by the exact
 * requested type, so an unlisted type makes them throw InvalidOperationException. Enums go through
 * GetEnum and GetEnumOptional with Enum.Parse instead. Required readers throw XmlException when a
 * node is missing, while the Optional variants return default(T). Writers mostly store
 * value.ToString(), and CreateFromXPath builds any missing path steps for AddOrUpdateByXPath.
 * CopyToObject fills an object's properties by calling GetOptional through reflection.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace Leap.Common.XmlHelper
{
    public static class XmlExtensions
    {
        /// <summary>
        /// Converts a string to the specified type
        /// </summary>
        /// <typeparam name="T">the type of the value to converted to</typeparam>
        /// <param name="value">the string value to be converted</param>
        /// <returns></returns>
        private static T ConvertType<T>(string value)
        {
            var type = typeof(T);
            if (type == typeof(Guid?) && value == null)
                return default(T);

            if (type == typeof(Guid) || type == typeof(Guid?))
                return (T)(object)Guid.Parse(value);

            return (T)Convert.ChangeType(value, type);
        }
        /// <summary>
        /// 将 XElement 数据拷贝到 obj 对象中（要求属性类型必须存在转换器），无匹配元素不进行任何操作
        /// </summary>
        /// <param name="node">xml元素</param>
        /// <param name="obj">要赋值的对象</param>
        /// <returns></returns>
        public static object CopyToObject(this XElement node, object obj)
        {
            //遍历指定对象所有属性
            foreach (var item in obj.GetType().GetProperties())
            {
                //获取属性类型
                var type = item.PropertyType;
                 
                // Each public property name is used as a relative XPath, so property Name is
                // filled from the first child <Name>; properties without such a child keep their
                // current value. A matching property whose type is not in Converters makes
                // GetOptional throw, which the reflective Invoke surfaces as
                // TargetInvocationException, and a property without a setter makes SetValue throw.
                if(node.Find(item.Name) != null)//存在对应名称的元素
                {
                    //通过反射构造 XElement 的 GetOptional<T>() 方法
                    var result = typeof(XmlExtensions).GetMethod("GetOptional").MakeGenericMethod(type)?.Invoke(node, new object[] { node, item.Name });

                    //为属性赋值
                    item.SetValue(obj, result);
                }
            }

            // Returns the same instance it was given, so calls can be chained.
            return obj;
        }
        /// <summary>
        /// 获取元素的值
        /// </summary>
        /// <typeparam name="T">要返回的类型</typeparam>
        /// <param name="xml">xml文件</param>
        /// <param name="elementXpath">元素表达式</param>
        /// <returns></returns>
        public static T Get<T>(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
                throw new ArgumentException("elementXpath can not be null or empty.");

            // The type must be an exact key in Converters: int and int? are separate entries, and
            // enums or float are not registered at all.
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            // XPathSelectElement evaluates the path relative to xml and yields only the first
            // match in document order.
            var element = xml.XPathSelectElement(elementXpath);

            if (element == null)
                throw new XmlException(elementXpath + " not found");

            var type = typeof(T);
            // Only non-nullable value types reject an empty value here. Example: <Age></Age> read
            // as int throws this XmlException, read as int? returns null through
            // StringToNullableInt32, and read as string returns "". A whitespace-only value such
            // as " " passes this check and fails in the parser instead.
            if (string.IsNullOrEmpty(element.Value) && type.GetTypeInfo().IsValueType && Nullable.GetUnderlyingType(typeof(T)) == null)
                throw new XmlException("value of " + elementXpath + " is null or empty.");

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }
            try
            {
                // element.Value is the joined text of all descendants, so an element holding child
                // elements is converted from their combined text. Any parse failure is wrapped so
                // the message names the XPath; the parser's own exception is kept as
                // InnerException.
                return (T)Converters[typeof(T)].Convert(element.Value);
            }
            catch (Exception e)
            {
                throw new Exception("failed to convert value of " + elementXpath, e);
            }
        }

        /// <summary>
        /// 定位 xml 中的指定元素，返回其值，如果元素不存在或值为空则返回默认值；若元素必须出现，则按 Get 的规则处理。
        /// </summary>
        /// <typeparam name="T">泛型类</typeparam>
        /// <param name="xml">xml 对象</param> 
        /// <param name="elementXpath">要定位的元素 XPath</param>
        /// <param name="elementMustPresent">指定的元素在 xml 文件中是否必须出现，如果为 false，则在没找到元素时返回默认值，否则抛出异常</param>
        /// <returns></returns>
        public static T Get<T>(this XElement xml, string elementXpath, bool elementMustPresent)
        {
            // With elementMustPresent true, this is exactly the strict Get above, including its
            // exception wrapping.
            if (elementMustPresent)
                return xml.Get<T>(elementXpath);

            var element = xml.XPathSelectElement(elementXpath);

            // In this lenient path, blank text counts as absent: <Count> </Count> gives 0 as int
            // and null as string, not the spaces.
            if (element == null || string.IsNullOrWhiteSpace(element.Value))
                return default(T);

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            // Unlike the strict overload, converter exceptions here are not wrapped, so a
            // malformed value surfaces as the parser's own FormatException or OverflowException.
            return (T)Converters[typeof(T)].Convert(element.Value);
        }

        /// <summary>
        /// 从 xml 中返回类型为 T 的值（元素值不可为空）
        /// </summary>
        /// <typeparam name="T">指定的类型（类型必须提供 XElement 中的泛型类扩展方法才支持）</typeparam>
        /// <param name="xml">xml元素</param>
        /// <returns></returns>
        public static T Get<T>(this XElement xml)
        {
            if (xml == null)
                throw new ArgumentNullException(nameof(xml));

            // Converts the element's own text rather than a node found by path. Blank text is
            // rejected for every T, including string and nullable types, so a nullable T never
            // gets null from blank input here.
            if (string.IsNullOrWhiteSpace(xml.Value))
                throw new XmlException("value can not be null or empty");

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException($"converter for type {typeof(T)} not registered.");
            }

            return (T)Converters[typeof(T)].Convert(xml.Value);
        }

        /// <summary>
        /// 查找 xml 节点中属性名为指定名称的属性值
        /// </summary>
        /// <typeparam name="T">属性值的类型</typeparam>
        /// <param name="xml">原始 xml 文件</param>
        /// <param name="attributeName">要查找的属性名</param>
        /// <returns></returns>
        public static T GetAttr<T>(this XElement xml, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
                throw new ArgumentException("attributeName can not be null or empty.");

            // The converter is checked before the attribute lookup, so an unsupported T fails even
            // when the attribute is absent.
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            // Only an attribute on xml itself is read; attributeName is a plain name, not an
            // XPath.
            var attribute = xml.Attribute(attributeName);

            if (attribute == null)
                throw new XmlException($"can not found attribute {attributeName} of element {xml.Name.LocalName} ");

            var type = typeof(T);
            // Same rule as Get: an empty value throws for int, becomes null for int?, and stays ""
            // for string. A whitespace-only value reaches the parser.
            if (string.IsNullOrEmpty(attribute.Value) && type.GetTypeInfo().IsValueType && Nullable.GetUnderlyingType(typeof(T)) == null)
                throw new XmlException($"attribute {attributeName} of element {xml.Name.LocalName} value can not be empty");

            return (T)Converters[typeof(T)].Convert(attribute.Value);
        }

        /// <summary>
        /// 根据指定元素 Xpath 和元素属性名获取属性值
        /// </summary>
        /// <typeparam name="T">返回的属性值类型</typeparam>
        /// <param name="xml">xml文件</param> 
        /// <param name="elementXPath">元素的 Xpath</param>
        /// <param name="attributeName">要获取的属性名</param>
        /// <returns></returns>
        public static T GetAttr<T>(this XElement xml, string elementXPath, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(elementXPath))
                throw new ArgumentException("elementXPath may not be null or empty.");

            if (string.IsNullOrWhiteSpace(attributeName))
                throw new ArgumentException("attributeName may not be null or empty.");

            // Find returns the first element the XPath selects; its attribute is then looked up by
            // plain name.
            var element = xml.Find(elementXPath);

            if (element == null)
                throw new XmlException($"specified element {elementXPath} not found. Root: {xml.Name.LocalName}");

            var attribute = element.Attribute(attributeName);

            if (attribute == null)
                throw new XmlException($"element {elementXPath} does not have attribute {attributeName}. Root: {xml.Name.LocalName}");

            var type = typeof(T);

            if (string.IsNullOrEmpty(attribute.Value) && type.GetTypeInfo().IsValueType && Nullable.GetUnderlyingType(typeof(T)) == null)
                throw new XmlException($"attribute {attributeName} 's value is empty");

            // Here the converter check comes after the lookups, so a missing element or attribute
            // is reported before an unsupported T. Converter exceptions below propagate unwrapped.
            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            return (T)Converters[typeof(T)].Convert(attribute.Value);
        }

        /// <summary>
        /// 获取元素的值（元素不存在或值为空字符串时返回默认值）
        /// </summary>
        /// <typeparam name="T">返回的值类型</typeparam>
        /// <param name="xml">XML文件</param>
        /// <param name="elementXpath">元素表达式</param>
        /// <returns></returns>
        public static T GetOptional<T>(this XElement xml, string elementXpath)
        {
            // CopyToObject finds this method by the name GetOptional through GetMethod, so another
            // public static method with the same name would make that lookup throw
            // AmbiguousMatchException.
            if (string.IsNullOrWhiteSpace(elementXpath))
                throw new ArgumentException("elementXPath may not be null or empty.");

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            var element = xml.XPathSelectElement(elementXpath);

            // Only the exact empty string counts as absent here, unlike the lenient Get overload.
            // A value of " " read as int reaches int.Parse and throws FormatException; read as
            // int? it returns null through StringToNullableInt32; read as string it returns the
            // spaces.
            if (element == null || element.Value == string.Empty) 
                return default(T);

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            return (T)Converters[typeof(T)].Convert(element.Value);
        }

        /// <summary>
        /// 获取元素中指定属性的值（属性不存在或值为空字符串时返回默认值）
        /// </summary>
        /// <typeparam name="T">返回的值类型</typeparam>
        /// <param name="xml">xml文件</param>
        /// <param name="attributeName">属性名</param>
        /// <returns></returns>
        public static T GetAttrOptional<T>(this XElement xml, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
                throw new ArgumentException("attributeName may not be null or empty.");

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            var attribute = xml.Attribute(attributeName);

            // A missing attribute, or one whose value is exactly "", gives default(T): 0 for int,
            // null for int? or string. A whitespace-only value goes to the converter.
            if (attribute == null || attribute.Value == string.Empty) 
                return default(T);

            return (T)Converters[typeof(T)].Convert(attribute.Value);
        }
        /// <summary>
        /// 获取元素的属性值（如果元素或属性不存在、属性值为空则返回默认值）
        /// </summary>
        /// <typeparam name="T">返回的值类型</typeparam>
        /// <param name="xml">xml文件</param>
        /// <param name="elementXPath">元素表达式</param>
        /// <param name="attributeName">属性名</param>
        /// <returns></returns>
        public static T GetAttrValueOptional<T>(this XElement xml, string elementXPath, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(elementXPath))
                throw new ArgumentException("elementXPath cannot be null or empty.");
            if (string.IsNullOrWhiteSpace(attributeName))
                throw new ArgumentException("attributeName cannot be null or empty.");

            if (!Converters.ContainsKey(typeof(T)))
            {
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");
            }

            // A missing element is not an error here, unlike in GetAttr.
            var element = xml.Find(elementXPath);
            if (element == null)
                return default(T);

            var attribute = element.Attribute(attributeName);
            // In this overload, whitespace-only values also count as absent, so " " read as int
            // gives 0 rather than a parse error.
            if (attribute == null || string.IsNullOrWhiteSpace(attribute.Value))
                return default(T);

            return (T)Converters[typeof(T)].Convert(attribute.Value);
        }

        /// <summary>
        /// 获取元素的属性值（如果元素或属性不存在则返回默认值）
        /// </summary>
        /// <typeparam name="T">返回类型</typeparam>
        /// <param name="xml">xml文件</param>
        /// <param name="attrXPath">属性XPath</param>
        /// <returns></returns>
        public static T GetAttrValueOptional<T>(this XElement xml, string attrXPath)
        {
            if (string.IsNullOrWhiteSpace(attrXPath))
                throw new ArgumentException("attrXPath cannot be null or empty.");

            if (!Converters.ContainsKey(typeof(T)))
                throw new InvalidOperationException("converter for " + typeof(T) + " not registered.");

            // Splits the path at its last '/', and takes the attribute name from the text after
            // the first '@'. Example: "Order/Item/@id" gives element path "Order/Item" and
            // attribute name "id". The argument must contain a '/', because with none LastIndexOf
            // returns -1 and Substring throws ArgumentOutOfRangeException.
            var pathSplit = attrXPath.Substring(0, attrXPath.LastIndexOf("/", StringComparison.CurrentCulture));
            var attrName = attrXPath.Substring(attrXPath.IndexOf("@", StringComparison.CurrentCulture) + 1);

            var element = xml.XPathSelectElement(pathSplit);
            if (element == null)
                return default(T);

            var attribute = element.Attribute(attrName);
            // Any attribute that is present, even with an empty value, goes to the converter: ""
            // gives null for int? and "" for string, but throws FormatException for int.
            if (attribute != null)
                return (T)Converters[typeof(T)].Convert(attribute.Value);
            else
                return default(T);
        }

        /// <summary>
        /// 查找指定元素，如果没有则返回 null
        /// </summary>
        /// <param name="xml">xml对象</param>
        /// <param name="elementXpath">元素 XPath</param>
        /// <returns></returns>
        public static XElement Find(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
                throw new ArgumentException("elementXPath may not be null or empty.");
            // Returns the first element in document order that the XPath selects relative to xml,
            // or null when nothing matches.
            return xml.XPathSelectElement(elementXpath);
        }

        /// <summary>
        /// Gets the specified element by XPath, or creates a new instance if it doesn't exist
        /// </summary>
        /// <param name="xml">XML</param>
        /// <param name="elementXpath">XPath to element</param>
        /// <returns>element instance</returns>
        public static XElement GetOrCreate(this XElement xml, string elementXpath)
        {
            var node = xml.Find(elementXpath);
            if (node == null)
            {
                // The whole argument becomes the new element's name, so this can create only a
                // plain child name. A value such as "a/b" is not a valid XML name, and the
                // XElement constructor throws XmlException; CreateFromXPath handles paths with
                // several steps.
                node = new XElement(elementXpath);
                xml.Add(node);
            }
            return node;
        }



        /// <summary>
        /// clone a child node
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        public static XElement Clone(this XElement xml)
        {
            // The XElement copy constructor deep-copies attributes and descendants. The copy has
            // no parent, so it can be added elsewhere without detaching the original.
            return new XElement(xml);
        }
        /// <summary>
        /// 根据指定的元素 XPath 和属性名查找特定元素
        /// </summary>
        /// <param name="xml">原始 xml 文档</param>
        /// <param name="elementXpath">xml 所在元素 Xpath</param>
        /// <param name="attributeName">要查找的属性名</param>
        /// <returns></returns>
        public static XAttribute FindAttr(this XElement xml, string elementXpath, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
                throw new ArgumentException("elementXPath may not be null or empty.");

            if (string.IsNullOrWhiteSpace(attributeName))
                throw new ArgumentException("attributeName may not be null or empty.");

            // Unlike GetAttr, this returns the XAttribute object itself, so callers can change or
            // remove it in place.
            XElement element = xml.XPathSelectElement(elementXpath);
            if (element == null)
                throw new XmlException($"specified element {elementXpath} not found. Root: {xml.Name.LocalName}");

            var attribute = element.Attribute(attributeName);
            if (attribute == null)
                throw new XmlException($"element {elementXpath} does not have an attribute {attributeName}. Root:{xml.Name.LocalName}");

            return attribute;
        }
        /// <summary>
        /// 根据指定的元素Xpath查找所有满足条件的元素（查找多个相同 element 的集合时使用）
        /// </summary>
        /// <param name="xml">原始xml</param>
        /// <param name="elementXpath">要查找的元素表达式</param>
        /// <returns></returns>
        public static IEnumerable<XElement> FindMany(this XElement xml, string elementXpath)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
                throw new ArgumentException("elementXPath may not be null or empty.");

            // Returns every element the XPath selects relative to xml, in document order; when
            // nothing matches, the sequence is empty, not null.
            return xml.XPathSelectElements(elementXpath);
        }

        /// <summary>
        /// 根据指定表达式查找指定元素，并赋值为指定值，如果指定元素不存在则抛出异常
        /// </summary>
        /// <typeparam name="T">值类型（通过 ToString 方法赋值）</typeparam>
        /// <param name="xml">原始xml</param>
        /// <param name="elementXpath">要查找的元素表达式</param>
        /// <param name="value">要赋的值</param>
        /// <returns></returns>
        public static XElement Set<T>(this XElement xml, string elementXpath, T value)
        {
            if (string.IsNullOrWhiteSpace(elementXpath))
                throw new ArgumentException("elementXPath may not be null or empty.");

            // The element must already exist; AddOrUpdateByXPath creates missing paths instead.
            var element = xml.XPathSelectElement(elementXpath);
            if (element == null)
                throw new XmlException($"specified element {elementXpath} not presented. ROOT: {xml.Name.LocalName}");

            // Assigning Value replaces all child nodes of the element with one text node. value
            // must be non-null, because ToString is called on it directly, and numbers and dates
            // are written in the current culture.
            element.Value = value.ToString();

            // Returns the root that was passed in, not the changed element, so several calls can
            // be chained on the same tree.
            return xml;
        }
        /// <summary>
        /// 根据指定的路径添加或更新值,如果路径不存在则创建，如果存在这更新相应的值
        /// </summary>
        /// <typeparam name="T">值类型</typeparam>
        /// <param name="xml">xml文件</param>
        /// <param name="xpath">元素路径</param>
        /// <param name="value">要赋的值</param>
        /// <returns></returns>
        public static XElement AddOrUpdateByXPath<T>(this XElement xml, string xpath, T value)
        {
            if (string.IsNullOrWhiteSpace(xpath))
                throw new ArgumentException("xpath cannot be null or empty.");

            if (value == null)
                throw new ArgumentNullException(nameof(value));

            // CreateFromXPath returns the existing element when the full path already selects one,
            // and otherwise builds each missing step; either way, the value lands on the last
            // element of the path.
            var element = xml.CreateFromXPath(xpath);

            // As in Set, this overwrites any child elements under that node with text.
            element.Value = value.ToString();

            return xml;
        }

        /// <summary>
        /// 设置指定属性的值，如上属性名不存在则新建
        /// </summary>
        /// <typeparam name="T">值类型（通过 ToString 赋值）</typeparam>
        /// <param name="xml">xml元素</param>
        /// <param name="attributeName">属性名</param>
        /// <param name="value">要赋的值</param>
        /// <returns></returns>
        public static XElement SetAttr<T>(this XElement xml, string attributeName, T value)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
                throw new ArgumentException("attributeName may not be null or empty.");

            var attribute = xml.Attribute(attributeName);
            if (attribute == null)
            {
                // A new attribute is created through SetAttributeValue, which formats the object
                // itself (a bool becomes "true") and creates nothing when value is null. An
                // existing attribute instead gets value.ToString() (a bool becomes "True").
                xml.SetAttributeValue(attributeName, value);
            }
            else
            {
                attribute.Value = value.ToString();
            }
            return xml;
        }

        /// <summary>
        /// xml节点增加或更新(添加或指定元素的值)
        /// </summary>
        /// <typeparam name="T">值类型（通过 ToString 赋值）</typeparam>
        /// <param name="xml">xml对象</param>
        /// <param name="elementName">元素名</param>
        /// <param name="value">要赋的值</param>
        /// <returns></returns>
        public static XElement AddOrUpdate<T>(this XElement xml, string elementName, T value)
        {
            if (string.IsNullOrWhiteSpace(elementName))
            {
                throw new ArgumentException("Argument cannot be null or whitespace.", nameof(elementName));
            }

            // Looks for a direct child with exactly this name, not an XPath; only the first such
            // child is touched.
            var element = xml.Element(elementName);
            if (element == null)
            {
                // A null value creates an empty element.
                xml.Add(new XElement(elementName, value?.ToString()));
            }
            else
            {
                if (value == null)
                {
                    // The old element is removed together with its attributes and children, and an
                    // empty one is appended after the remaining siblings, so its position changes.
                    element.Remove();
                    xml.Add(new XElement(elementName));
                }
                else
                {
                    // The element keeps its position and attributes, but its content is replaced
                    // by the text of value.
                    element.Value = value.ToString();
                }
            }

            return xml;
        }

        /// <summary>
        /// xml属性增加或更新(添加或指定元素的属性和属性的值)
        /// </summary>
        /// <typeparam name="T">值类型（通过 ToString 赋值）</typeparam>
        /// <param name="xml">xml对象</param>
        /// <param name="attributeName">属性名</param>
        /// <param name="value">要赋的值</param>
        /// <returns></returns> 
        public static XElement AddOrUpdateAttr<T>(this XElement xml, string attributeName, T value)
        {
            if (string.IsNullOrWhiteSpace(attributeName))
            {
                throw new ArgumentException("Argument cannot be null or whitespace.", nameof(attributeName));
            }

            var attribute = xml.Attribute(attributeName);

            if (attribute == null)
            {
                // Both branches call value.ToString(), so value must be non-null. Unlike SetAttr,
                // the stored text is the same whether the attribute is new or already exists.
                xml.SetAttributeValue(attributeName, value.ToString());
            }
            else
            {
                attribute.Value = value.ToString();
            }

            return xml;
        }
        /// <summary>
        /// xml节点增加新值或替换原有值
        /// </summary>
        /// <param name="xml"></param>
        /// <param name="elementName"></param>
        /// <param name="newElement"></param>
        /// <returns></returns>
        public static XElement AddOrReplace(this XElement xml, string elementName, XElement newElement)
        {
            if (string.IsNullOrWhiteSpace(elementName))
            {
                throw new ArgumentException("Argument cannot be null or whitespace.", nameof(elementName));
            }

            // Only the first direct child named elementName is replaced. newElement may carry a
            // different name, and then a later call with the same elementName will not find it. If
            // newElement already belongs to another tree, LINQ to XML inserts a copy, so later
            // edits to the argument do not reach xml.
            var element = xml.Element(elementName);

            if (element == null)
            {
                xml.Add(newElement);
                return xml;
            }

            element.ReplaceWith(newElement);

            return xml;
        }

        /// <summary>
        /// XElement转换为XmlElement
        /// </summary>
        /// <param name="xml">ci xml</param>
        /// <returns></returns>
        public static XmlElement ToXmlElement(this XElement xml)
        {
            var xmldoc = new XmlDocument();
            // The element is serialized to text and parsed into a new XmlDocument, so the result
            // is a detached copy owned by that document; edits to it never reach the XElement.
            xmldoc.LoadXml(xml.ToString());

            // XElement.ToString writes no XML declaration, so the document's first child is the
            // root element itself.
            XmlElement xel = (XmlElement)xmldoc.FirstChild;

            return xel;
        }
        /// <summary>
        /// 根据指定 Xpath 表达式创建相应的元素
        /// </summary>
        /// <param name="xml">xml对象</param>
        /// <param name="xpath">rxml Xpath</param>
        /// <returns></returns>
        public static XElement CreateFromXPath(this XElement xml, string xpath)
        {
            // An element already at the full path is returned untouched, so repeated calls with
            // the same path do not duplicate nodes.
            var element = xml.Find(xpath);
            if (element != null)
                return element;

            var currentNode = xml; //从根节点开始
            // Each '/'-separated segment is one step, either a plain element name or a name
            // followed by one [@key=value] predicate. Example: "a/b[@id='1']" on an empty root
            // creates <a>, then <b id="1"> inside it, and returns the <b>.
            var splits = xpath.Split('/'); // 分割节点
            var xpathSoFar = string.Empty; // 当前节点的路径

            foreach (var item in splits)
            {
                // For the input "a/b" the probes are "./a" and then "./a/b", i.e. paths
                // relative to xml.
                xpathSoFar += "/" + item;

                element = xml.Find("." + xpathSoFar); //看之前的路径是否已存在
                if (element != null)
                {
                    // An existing prefix becomes the parent for the next step.
                    currentNode = element;
                }
                else
                {
                    if (item.Contains("[")) //如果含有条件属性
                    {
                        // For segment "b[@id='1']": attrIndexStart is 1 and attrIndexEnd is 9, so
                        // elementTag is "b" and the bracket text is "[@id='1'" (the ']' is
                        // excluded). Stripping '[', ']' and '@' leaves "id='1'", which splits on
                        // '=' into key "id" and value "'1'".
                        var attrIndexStart = item.IndexOf("[", StringComparison.CurrentCulture);
                        var attrIndexEnd = item.IndexOf("]", StringComparison.CurrentCulture);

                        var elementTag = item.Substring(0, attrIndexStart);
                        var tempAttributeKeyValue = item.Substring(attrIndexStart, attrIndexEnd - attrIndexStart);
                        var getAttributeKeyValue = tempAttributeKeyValue.Replace("[", "").Replace("]", "").Replace("@", "");

                        string[] keyValuePair = getAttributeKeyValue.Split('=');

                        string key = keyValuePair[0];
                        string value = keyValuePair[1];
                        // Surrounding single or double quotes are removed, so "'1'" becomes "1";
                        // an unquoted value is used as is.
                        if (value.StartsWith("'") && value.EndsWith("'"))
                        {
                            value = value.Substring(1, value.Length - 2);
                        }
                        else if (value.StartsWith("\"") && value.EndsWith("\""))
                        {
                            value = value.Substring(1, value.Length - 2);
                        }

                        // The new element carries the predicate's attribute, so probing the same
                        // path again later finds it instead of creating a duplicate.
                        var tempElement = new XElement(elementTag, new XAttribute(key, value));
                        currentNode.Add(tempElement);
                        currentNode = tempElement;
                    }
                    else
                    {
                        // A plain segment becomes an element of that name, appended under the
                        // current node.
                        var tempElement = new XElement(item);
                        currentNode.Add(tempElement);
                        currentNode = tempElement;
                    }
                }
            }
            // Returns the deepest element of the path, whether it was found or newly created.
            return currentNode;
        }
        /// <summary>
        /// 通过节点名称查找并创建相应的值
        /// </summary>
        /// <param name="xml">从该参数指定的节点下查找或创建相应的节点</param>
        /// <param name="name">节点名</param>
        /// <returns></returns>
        public static XElement CreateByName(this XElement xml, string name)
        {
            var element = xml.Find(name);
            if (element == null)
            {
                // As in GetOrCreate, name is looked up as an XPath but used as an element name
                // when missing, so creation works only for a plain name.
                element = new XElement(name);
                xml.Add(element);
            }

            return element;
        }

        /// <summary>
        /// 从原始xml指定节点中移除指定的节点
        /// </summary>
        /// <param name="xml">原始xml</param>
        /// <param name="xpath">xml节点路径</param>
        public static void Remove(this XElement xml, string xpath)
        {
            if (string.IsNullOrWhiteSpace(xpath))
            {
                throw new ArgumentException("Argument cannot be null or whitespace.", nameof(xpath));
            }

            var element = xml.Find(xpath);
            // Only the first matching element is removed; a path that selects nothing is ignored.
            element?.Remove();
        }
        /// <summary>
        /// 获取指定元素的值并自动转换为指定的枚举值
        /// </summary>
        /// <typeparam name="T">枚举类型</typeparam>
        /// <param name="xml">指定元素</param>
        /// <param name="elementXPath">元素Xpath</param>
        /// <returns></returns>
        public static T GetEnum<T>(this XElement xml, string elementXPath)
        {
            if (string.IsNullOrWhiteSpace(elementXPath))
            {
                throw new ArgumentException("Argument cannot be null or whitespace.", nameof(elementXPath));
            }
            var element = xml.XPathSelectElement(elementXPath);

            if (element == null)
                throw new XmlException(elementXPath + " not found");

            var type = typeof(T);
            // Enums and nullable enums are both value types, so blank text throws here for either
            // form.
            if (string.IsNullOrWhiteSpace(element.Value) && type.GetTypeInfo().IsValueType)
                throw new XmlException("value of " + elementXPath + " is null or empty."); 

            // Bypasses Converters and calls Enum.Parse on the underlying enum type. Enum.Parse is
            // case-sensitive and accepts a member name, comma-separated names, or a number: for
            // enum Color { Red, Green }, "Green" gives Color.Green, and "5" gives (Color)5 even
            // with no such member. An unknown name throws ArgumentException, unwrapped.
            return Nullable.GetUnderlyingType(typeof(T)) != null ? (T)Enum.Parse(Nullable.GetUnderlyingType(typeof(T)), element.Value) : (T)Enum.Parse(typeof(T), element.Value); 
        }
        /// <summary>
        /// 获取指定元素的值并自动转换为指定的枚举值
        /// </summary>
        /// <typeparam name="T">枚举类型</typeparam>
        /// <param name="xml">指定元素</param>
        /// <param name="elementXPath">元素Xpath</param>
        /// <returns></returns>
        public static T GetEnumOptional<T>(this XElement xml, string elementXPath)
        {
            if (string.IsNullOrWhiteSpace(elementXPath))
            {
                throw new ArgumentException("Argument cannot be null or whitespace.", nameof(elementXPath));
            }
            var element = xml.XPathSelectElement(elementXPath);

            // Missing or blank text gives default(T): null for a nullable enum, or the value 0 for
            // a plain enum, whether or not a member has that value.
            if (element == null || string.IsNullOrWhiteSpace(element.Value))
                return default(T);

            // Present text is parsed exactly as in GetEnum, so an unrecognised name still throws.
            return Nullable.GetUnderlyingType(typeof(T)) != null ? (T)Enum.Parse(Nullable.GetUnderlyingType(typeof(T)), element.Value) : (T)Enum.Parse(typeof(T), element.Value);
        }
        /// <summary>
        /// xml转化为对应的对象
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="xml"></param>
        /// <returns></returns>
        public static T ToObject<T>(this XElement xml) where T : class, IXmlSerializable, new()
        {
            // A null element yields null rather than an exception, so the result of Element() or
            // Find() can be passed straight in.
            if (xml == null)
                return default(T);

            var o = new T();
            // All reading is delegated to T's own FromXml on a fresh instance made through the
            // new() constraint.
            o.FromXml(xml);

            return o;
        }

        /// <summary>
        /// Lookup table shared by every typed Get, GetAttr and Optional reader, keyed by the exact
        /// requested Type. int and int? map to different converters, and any unlisted type, such as
        /// enums, float or char, makes those readers throw InvalidOperationException. A converter
        /// added here becomes available to all of them at once.
        /// </summary>
        private static readonly IDictionary<Type, IStringConverter> Converters =
            new Dictionary<Type, IStringConverter>
            {
                {typeof(short), new StringToInt16()},
                {typeof(short?), new StringToNullableInt16()},
                {typeof(int), new StringToInt()},
                {typeof(int?), new StringToNullableInt32()},
                {typeof(long), new StringToInt64()},
                {typeof(long?), new StringToNullableInt64()},
                {typeof(Guid), new StringToGuid()},
                {typeof(Guid?), new StringToNullableGuid()},
                {typeof(DateTime), new StringToDateTime()},
                {typeof(DateTime?), new StringToNullableDateTime()},
                {typeof(decimal), new StringToDecimal()},
                {typeof(decimal?), new StringToNullableDecimal()},
                {typeof(double), new StringToDouble()},
                {typeof(double?), new StringToNullableDouble()},
                {typeof(string), new StringToString()},
                {typeof(bool), new StringToBool()},
                {typeof(bool?), new StringToNullableBool()},
                {typeof(byte), new StringToByte()},
                {typeof(byte?), new StringToNullableByte()},
            };
    }
}
