/*
 * Guesses base forms of a French word by rewriting its ending with chains of string replacements.
 * Each pass starts again from the lowercased word, except one that continues from the previous
 * pass's result. Each pass that changes the word adds a NormalizeItem holding the trimmed result
 * and a tag naming the kind of change. The later passes skip any result whose Word is already
 * listed, since NormalizeItem equality compares Word alone.
 */
using System;
using System.Collections.Generic;

namespace Peldatia
{
    /// <summary>
    /// 本地执行正规化单词
    /// </summary>
    public class NormalizeFr
    {
        /// <summary>
        /// Returns suggestions in pass order. A word that no rule changes yields an empty list, and
        /// a null word throws at ToLower.
        /// </summary>
        public static List<NormalizeItem> RemoveWordEnd(string OrgWord)
        {

            List<NormalizeItem> suggestions = new List<NormalizeItem>();

            OrgWord = OrgWord.ToLower() + "  ";//加两个空格,末尾判断 ,  补回


            string BakWord = OrgWord;


            //阴性单数,特殊
            OrgWord = OrgWord.Replace("euse  ", "eux  ");
            OrgWord = OrgWord.Replace("ouse  ", "oux  ");

            // These need their own lines because "euse  " does not match inside "euses  ".
            OrgWord = OrgWord.Replace("euses  ", "eux  ");
            OrgWord = OrgWord.Replace("ouses  ", "oux  ");


            if (OrgWord != BakWord) suggestions.Add(new NormalizeItem(OrgWord.TrimEnd(), "阴性变化"));

            OrgWord = BakWord;

            //复数特殊
            // The list starts with the two spaces that end each word, so only a whole listed word
            // matches ("maux" is not "emaux").
            if ("  baux  coraux  emaux  émaux  soupiraux  travaux  vantaux  vitraux  ".Contains("  " + OrgWord))
            {
                // Listed words take "ail", e.g. "travaux  " becomes "travail  ", which none of the
                // later patterns match.
                OrgWord = OrgWord.Replace("aux  ", "ail  ");
            }

            // Order matters: "eaux" is rewritten before "aux", so "bateaux" gives "bateau" rather
            // than "bateal", while "chevaux" falls through to "cheval".
            OrgWord = OrgWord.Replace("eaux  ", "eau  ");
            OrgWord = OrgWord.Replace("eux  ", "eu  ");
            OrgWord = OrgWord.Replace("aux  ", "al  ");
            OrgWord = OrgWord.Replace("oux  ", "ou  ");


            NormalizeItem nitem;
            if (OrgWord != BakWord)
            {
                nitem = new NormalizeItem(OrgWord.TrimEnd(), "复数变化");
                suggestions.Add(nitem);
            }

            OrgWord = BakWord;

            
      //复数去末尾

            OrgWord = OrgWord.Replace("s  ", "  ");
            if (OrgWord != BakWord)
            {
                nitem = new NormalizeItem(OrgWord.TrimEnd(), "复数变化");
                suggestions.Add(nitem);
            }

            OrgWord = BakWord;


            // From here the rules are cumulative, e.g. "actrices" loses its s to become "actrice",
            // then "trice" becomes "teur", giving "acteur".
            OrgWord = OrgWord.Replace("ées  ", "e  ");
            OrgWord = OrgWord.Replace("ees  ", "e  ");


            OrgWord = OrgWord.Replace("ives  ", "if  ");
            OrgWord = OrgWord.Replace("s  ", "  ");


            OrgWord = OrgWord.Replace("ment  ", "  ");


            OrgWord = OrgWord.Replace("elle  ", "el  ");
            OrgWord = OrgWord.Replace("olle  ", "ou  ");
            OrgWord = OrgWord.Replace("ulle  ", "ul  ");
            OrgWord = OrgWord.Replace("ille  ", "il  ");
            OrgWord = OrgWord.Replace("otte  ", "ot  ");
            OrgWord = OrgWord.Replace("ette  ", "et  ");
            OrgWord = OrgWord.Replace("ienne  ", "ien  ");
            OrgWord = OrgWord.Replace("onne  ", "on  ");
            OrgWord = OrgWord.Replace("enne  ", "en  ");
            OrgWord = OrgWord.Replace("trice  ", "teur  ");
            OrgWord = OrgWord.Replace("ve  ", "f  ");
            OrgWord = OrgWord.Replace("ée  ", "er  ");
            OrgWord = OrgWord.Replace("ière  ", "ier  ");

            if (OrgWord != BakWord)
            {
                nitem = new NormalizeItem(OrgWord.TrimEnd(), "智能建议");
                // Contains uses NormalizeItem.Equals, so a word already suggested under another
                // tag is not added again.
                if (!suggestions.Contains(nitem)) suggestions.Add(nitem);
            }

            // Keeps the cumulative result so the next pass strips es or e from it, e.g.
            // "rapidement" gave "rapide" above and becomes "rapid" here.
            string BakWord1 = OrgWord;

            OrgWord = OrgWord.Replace("es  ", "  ");
            OrgWord = OrgWord.Replace("e  ", "  ");

            if (OrgWord != BakWord1)
            {
                nitem = new NormalizeItem(OrgWord.TrimEnd(), "阴性变化");
                if (!suggestions.Contains(nitem)) suggestions.Add(nitem);
            }

            // The last pass restarts from the original word and strips es, then s, then e, e.g.
            // "petites" gives "petit".
            OrgWord = BakWord;

            OrgWord = OrgWord.Replace("es  ", "  ");
            OrgWord = OrgWord.Replace("s  ", "  ");
            OrgWord = OrgWord.Replace("e  ", "  ");

            if (OrgWord != BakWord)
            {
                nitem = new NormalizeItem(OrgWord.TrimEnd(), "阴性变化");
                if (!suggestions.Contains(nitem)) suggestions.Add(nitem);
            }



            return suggestions;
        }


    }

    /// <summary>
    /// Pairs a suggested word with Ifo, the tag of the rule that produced it.
    /// </summary>
    public class NormalizeItem : IEquatable<NormalizeItem>
    {

        public string Word;
        public string Ifo;

        public NormalizeItem(string w, string i)
        {
            Word = w;
            Ifo = i;

        }

        /// <summary>
        /// Only Word is compared, so items with different tags are equal. A null other throws.
        /// </summary>
        public bool Equals(NormalizeItem other)
        {
            if (Word == other.Word) return true;
            else return false;

        }
    }
}
