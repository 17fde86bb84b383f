/*
 * Describes the methodResponse XML for XmlSerializer: params hold param entries, each with a value
 * whose struct lists named members.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Mitavan.Lib.Credentials
{
    [XmlRoot("methodResponse")]
    public class MethodResponse
    {
        [XmlArray("params")]
        [XmlArrayItem("param")]
        public List<Param> Params { get; set; }
    }

    public class Param
    {
        [XmlElement("value")]
        public Value Value { get; set; }
    }

    public class Value
    {
        [XmlElement("struct")]
        public Struct Struct { get; set; }
    }

    public class Struct
    {
        [XmlElement("member")]
        public List<Member> Members { get; set; }
    }

    public class Member
    {
        [XmlElement("name")]
        public string Name { get; set; }

        [XmlElement("value")]
        public MemberValue Value { get; set; }
    }

    /// <summary>
    /// A member value is read from whichever of array, i4, string or base64 it contains; absent
    /// ones stay null, and base64 content is kept as undecoded text. Array items reuse Value, so
    /// they can hold nested structs.
    /// </summary>
    public class MemberValue
    {
        [XmlElement("array")]
        public ArrayValue ArrayValue { get; set; }

        [XmlElement("i4")]
        public int? IntegerValue { get; set; }

        [XmlElement("string")]
        public string StringValue { get; set; }

        [XmlElement("base64")]
        public string Base64Value { get; set; }
    }

    public class ArrayValue
    {
        [XmlArray("data")]
        [XmlArrayItem("value")]
        public List<Value> Data { get; set; }
    }
}
