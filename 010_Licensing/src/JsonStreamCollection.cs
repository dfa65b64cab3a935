/*
 * Serialises its JSON elements one after another into a single string, writing each with an empty
 * prefix and the isIndented setting.
 */
using System;

namespace Licensing {
    class JsonStreamCollection {

        private NodeList nodes;
        protected internal bool isFlushed = false;
        protected internal bool isRaw = false;
        protected internal bool isIndented = true;
  
        public JsonStreamCollection() {
            this.nodes = new NodeList();
        }

          
        public override string ToString() {
            CharBuffer builder = new CharBuffer();
            int i = 0;
            while (i < this.nodes.Count()) {
                ((JsonElement)this.nodes.Get(i)).WriteTo("", builder, this.isIndented);
                i++;
            }
            string text;

            // A result that is only an empty array or an empty object is returned as an empty
            // string.
            if (builder.ToString().Equals("[]") || builder.ToString().Equals("{}")) {
                text = "";
            } else {
                text = builder.ToString();
            }
            return text;
        }
    }
}
