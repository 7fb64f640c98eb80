/*
 * Category record with an ID and a 类别 name; ToString prints both as "ID:…,类别:…".
 */
namespace DORVOLIO.Models
{
    public class Categories
    {
        public int ID { get; set; }
        public string 类别 { get; set; }
        public override string ToString()
        {
            return $"ID:{ID},类别:{类别}";
        }

    }
}
