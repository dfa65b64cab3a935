/*
 * Builds a binary decoding tree from the code and symbol lists in HuffmanTables and maps a
 * complete bit sequence back to its character. Each code is walked from the root, creating nodes
 * as needed, and its symbol is stored on the node where the walk ends.
 */
namespace Licensing
{
    internal sealed class HuffmanCodec
    {
        private HuffmanNode root;

        internal HuffmanCodec()
        {
            root = new HuffmanNode(null, null, null);
            BuildTree();
        }

        private void BuildTree()
        {
            for (int i = 0; i < HuffmanTables.CodeCount(); i++)
            {
                AddCode(HuffmanTables.GetCode(i), HuffmanTables.GetSymbol(i));
            }
        }

        private void AddCode(byte[] code, char symbol)
        {
            HuffmanNode node = root;
            for (int n = 0; n < code.Length; n++)
            {
                // A bit of 1 follows q and any other value follows v, the same choice Decode
                // makes.
                if (code[n] != 1)
                {
                    if (node.v == null)
                    {
                        node.v = new HuffmanNode(node, null, null);
                    }
                    node = node.v;
                }
                else
                {
                    if (node.q == null)
                    {
                        node.q = new HuffmanNode(node, null, null);
                    }
                    node = node.q;
                }
            }
            node.s = symbol;
        }

        /// <summary>
        /// Walks the whole bit array from the root on each call. Only a node with no children
        /// appends its symbol and returns true, so the caller passes growing prefixes and starts
        /// over after a success.
        /// </summary>
        public bool Decode(byte[] bits, TextBuffer output)
        {
            HuffmanNode node = root;
            for (int n = 0; n < bits.Length; n++)
            {
                node = bits[n] == 1 ? node.q : node.v;
            }
            if (node.v == null && node.q == null)
            {
                output.jO(node.s);
                return true;
            }
            return false;
        }
    }
}
