/*
 * Links a header id to a document id. Equality rests on that id pair, so duplicate links collapse
 * in hash-based collections.
 */
namespace WebApiViewModels.PayrollViewModels
{
    public class SbrDocumentLink
    {
        public virtual int idSbrDocumentLink { get; set; }
        public virtual int SbrHeaderId { get; set; }
        public virtual int SbrDocumentId { get; set; }

        public override bool Equals(object obj)
        {
            var compareTo = obj as SbrDocumentLink;

            if (ReferenceEquals(this, compareTo))
            {
                return true;
            }

            if (compareTo == null)
            {
                return false;
            }

            // The row key idSbrDocumentLink is ignored, so two links with the same pair are equal.
            return SbrDocumentId == compareTo.SbrDocumentId
                && SbrHeaderId == compareTo.SbrHeaderId;
        }

        public override int GetHashCode()
        {
            // The hash is order-sensitive: with a type hash of 1, header 2 and document 5 give
            // ((1*31)^2)*31^5 = 902.
            int hash = GetType().GetHashCode();
            hash = (hash * 31) ^ SbrHeaderId.GetHashCode();
            return (hash * 31) ^ SbrDocumentId.GetHashCode();
        }
    }
}
