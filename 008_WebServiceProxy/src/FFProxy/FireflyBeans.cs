#pragma warning disable 1591

namespace WebServiceProxy.FFProxy {
    using System.Xml.Serialization;

    /// <summary>What every session call sends: the session a login opened.</summary>
    [XmlType(Namespace="http://backend.example/")]
    [XmlInclude(typeof(logDataPointRequestBean))]
    [XmlInclude(typeof(logClientUpdateRequestBean))]
    [XmlInclude(typeof(saveClientBlobRequestBean))]
    [XmlInclude(typeof(findClientBlobRequestBean))]
    [XmlInclude(typeof(findClientDataRequestBean))]
    public partial class requestBean {
        /// <summary>
        /// Form Unqualified writes the element with no namespace, so a derived bean still
        /// serializes this as a plain &lt;sessionId&gt; element even though the type itself sits in
        /// the backend namespace; every field in these beans follows the same rule.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string sessionId;
    }

    /// <summary>Every answer's outcome: errorCode 0 is success.</summary>
    [XmlType(Namespace="http://backend.example/")]
    [XmlInclude(typeof(loginResponseBean))]
    [XmlInclude(typeof(findClientBlobResponseBean))]
    [XmlInclude(typeof(findClientDataResponseBean))]
    public partial class responseBean {
        /// <summary>
        /// An int field is always written, and if the element is missing from a reply the field
        /// keeps its default of 0 after deserialization, which reads the same as success.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int errorCode;
        /// <summary>
        /// A null string field is left out of the XML, and a missing element deserializes back to
        /// null, not to an empty string.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string errorMessage;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class loginRequestBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string userName;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string password;
        /// <summary>
        /// licenseType is an int, so an unset value goes out as 0 rather than being omitted;
        /// loginResponseBean returns a licenseType field of its own.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int licenseType;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string userAgent;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string clientVersion;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class loginSSORequestBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int licenseType;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string userAgent;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string clientVersion;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class loginDesktopSSORequestBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int licenseType;
        /// <summary>
        /// ssoTypeId, tenantId, ssoToken and idToken are what set this bean apart from
        /// loginSSORequestBean; both LoginDesktopSSOUser and LoginDesktopSSOUserFromAuthToken send
        /// this same bean.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int ssoTypeId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string tenantId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string ssoToken;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string idToken;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string userAgent;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string clientVersion;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class loginResponseBean : responseBean {
        /// <summary>
        /// This sessionId is declared here, not inherited: loginResponseBean derives from
        /// responseBean, and the value it returns is the one later requests place in
        /// requestBean.sessionId.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string sessionId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string userId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string displayName;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int licenseType;
    }

    /// <summary>Each data point is one array of strings: its name, then its values.</summary>
    [XmlType(Namespace="http://backend.example/")]
    public partial class logDataPointRequestBean : requestBean {
        /// <summary>
        /// The two XmlArrayItem attributes name the two levels: dataPoints holds one dataPoint
        /// element per inner array, and each dataPoint holds one value element per string, so
        /// {{"a","1"}} becomes
        /// &lt;dataPoints&gt;&lt;dataPoint&gt;&lt;value&gt;a&lt;/value&gt;&lt;value&gt;1&lt;/value&gt;&lt;/dataPoint&gt;&lt;/dataPoints&gt;.
        /// </summary>
        [XmlArray(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("dataPoint", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("value", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, NestingLevel=1)]
        public string[][] dataPoints;
    }

    /// <summary>Each update is one array of strings: product, edition, from and to version, outcome.</summary>
    [XmlType(Namespace="http://backend.example/")]
    public partial class logClientUpdateRequestBean : requestBean {
        [XmlArray(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("update", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("value", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, NestingLevel=1)]
        public string[][] updates;
    }

    /// <summary>Stores a blob of a kind under an owner and name; no data deletes it.</summary>
    [XmlType(Namespace="http://backend.example/")]
    public partial class saveClientBlobRequestBean : requestBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string ownerId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string blobType;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string name;
        /// <summary>
        /// base64Binary sends the bytes as base64 text, so {1, 2, 3} travels as "AQID"; a null
        /// array leaves the element out entirely.
        /// </summary>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType="base64Binary")]
        public byte[] data;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class findClientBlobRequestBean : requestBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string ownerId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string blobType;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string name;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class findClientBlobResponseBean : responseBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public bool found;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int version;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType="base64Binary")]
        public byte[] data;
    }

    /// <summary>Lists the blobs of a kind under an owner, or only the one named.</summary>
    [XmlType(Namespace="http://backend.example/")]
    public partial class findClientDataRequestBean : requestBean {
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string ownerId;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string blobType;
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string name;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class findClientDataResponseBean : responseBean {
        /// <summary>
        /// names and versions are two separate lists, each wrapped in its own element; nothing in
        /// the types ties names[i] to versions[i], so any pairing rests on the order the service
        /// sends.
        /// </summary>
        [XmlArray(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("name", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string[] names;
        [XmlArray(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("version", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int[] versions;
    }

    [XmlType(Namespace="http://backend.example/")]
    public partial class translateRequestBean : requestBean { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class translateResponseBean : responseBean { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class languageResponseBean : responseBean { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class userValidationRequestBean : requestBean { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class voiceDataRequestBean : requestBean { }

    [XmlType(Namespace="http://backend.example/")]
    public partial class voiceDataResponseBean : responseBean { }
}
