/*
 * Wide contract that mixes request accessors (headers, cookies, query, form values, server
 * variables, body bytes and a Stream) with file metadata get/set pairs (name, directory,
 * extension, size, timestamps, MIME type, charset, attributes, flags, tags). Attach binds a
 * ConnectionBase, and Load takes no arguments.
 */
using System.IO;

namespace Licensing
{
    internal interface IFileEntry
    {
        void Attach(ConnectionBase connection);
        void SetHeader(string name, string value);
        void SetCookie(string name, string value);
        void SetParameter(string name, string value);
        string GetPath();
        string GetHeader(string name);
        string GetMethod();
        string GetCookie(string name);
        string GetQuery();
        string GetParameter(string name);
        string GetContentType();
        string GetQueryValue(string name);
        string GetUrl();
        string GetFormValue(string name);
        string GetServerVariable(string name);
        void Load();
        string GetBody();
        /// <summary>
        /// Content length is an int, so lengths above 2,147,483,647 cannot be represented.
        /// </summary>
        int GetContentLength();
        string GetRemoteAddress();
        string GetUserAgent();
        string GetEncoding();
        byte[] GetBytes();
        Stream OpenStream();
        /// <summary>
        /// Headers, cookies, parameters and attributes come back whole as OrderedMap, while single
        /// entries go through name-keyed getters.
        /// </summary>
        OrderedMap GetHeaders();
        OrderedMap GetCookies();
        string GetProtocol();
        string GetHost();
        string GetScheme();
        void SetScheme(string value);
        string GetName();
        void SetName(string value);
        OrderedMap GetParameters();
        void SetParameters(OrderedMap value);
        string GetDisplayName();
        void SetDisplayName(string value);
        string GetDirectory();
        void SetDirectory(string value);
        string GetExtension();
        void SetExtension(string value);
        string GetOwner();
        void SetOwner(string value);
        /// <summary>
        /// Size is an int as well, with the same 2,147,483,647 ceiling.
        /// </summary>
        int GetSize();
        void SetSize(int value);
        /// <summary>
        /// Created, modified and accessed times are strings rather than DateTime values, so the
        /// contract implies no format or time zone.
        /// </summary>
        string GetCreated();
        void SetCreated(string value);
        string GetModified();
        void SetModified(string value);
        string GetAccessed();
        void SetAccessed(string value);
        string GetMimeType();
        void SetMimeType(string value);
        void SetCharset(string value);
        string GetCharset();
        string GetLocation();
        void SetLocation(string value);
        int GetStatus();
        void SetStatus(int value);
        void SetDescription(string value);
        string GetDescription();
        void SetTitle(string value);
        string GetTitle();
        string GetVersion();
        void SetVersion(string value);
        OrderedMap GetAttributes();
        void SetAttributes(OrderedMap value);
        void SetAttribute(string name, string value);
        int GetFlags();
        void SetFlags(int value);
        string GetSource();
        void SetSource(string value);
        string GetTarget();
        void SetTarget(string value);
        string GetLabel();
        void SetLabel(string value);
        /// <summary>
        /// GetComment has no matching setter, unlike most entries here.
        /// </summary>
        string GetComment();
        bool IsHidden();
        void SetHidden(bool value);
        string GetTag();
        void SetTag(string value);
    }
}
