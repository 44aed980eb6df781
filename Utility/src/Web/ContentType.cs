/*
 * Wraps a MIME type string and offers static properties for common application, audio, image and
 * text types. Each property returns a new instance on every access, and the class does not
 * override Equals, so two values can only be matched by comparing their ToString results, which is
 * what BaseRequest does. None holds no type, and BaseRequest leaves the request content type unset
 * for it.
 */
namespace Utility.Web
{
    public class ContentType
    {
        public static ContentType None { get { return new ContentType(""); } }

        // Applications
        public static ContentType Javascript    { get { return new ContentType("application/javascript"); } }
        public static ContentType OctetStream   { get { return new ContentType("application/octet-stream"); } }
        public static ContentType OGG           { get { return new ContentType("application/ogg"); } }
        public static ContentType PDF           { get { return new ContentType("application/pdf"); } }
        public static ContentType XML           { get { return new ContentType("application/xml"); } }
        public static ContentType JSON          { get { return new ContentType("application/json"); } }
        public static ContentType ZIP           { get { return new ContentType("application/zip"); } }
        public static ContentType WWWFormUrlEncoded { get { return new ContentType("application/x-www-form-urlencoded"); } }

        // Audio
        public static ContentType MPEG          { get { return new ContentType("audio/mpeg"); } }

        // Images
        public static ContentType GIF           { get { return new ContentType("image/gif"); } }
        public static ContentType JPEG          { get { return new ContentType("image/jpeg"); } }
        public static ContentType PNG           { get { return new ContentType("image/png"); } }
        public static ContentType TIFF          { get { return new ContentType("image/tiff"); } }

        // Text
        public static ContentType HTML          { get { return new ContentType("text/html"); } }
        public static ContentType Plain         { get { return new ContentType("text/plain"); } }

        /// <summary>
        /// Set only by the constructor; nothing in this class changes it afterwards.
        /// </summary>
        private string _contentType;

        /// <summary>
        /// Any string is accepted as given, including types not listed above.
        /// </summary>
        public ContentType(string contentTypeStr)
        {
            _contentType = contentTypeStr;
        }

        /// <summary>
        /// Returns the wrapped string exactly as it was passed, and BaseRequest writes that string
        /// as the request content type.
        /// </summary>
        public override string ToString()
        {
            return _contentType;
        }
    }
}
