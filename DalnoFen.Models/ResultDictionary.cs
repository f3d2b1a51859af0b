/*
 * A content string paired with a tag that raises a property change when either one changes.
 */
using DalnoFen.Interfaces;
using Newtonsoft.Json;

namespace DalnoFen.Models
{
    public class ResultDictionary : NotifyBase, IResultDictionary
    {
        private string _content;
        public string Content
        {
            get => _content;
            set
            {
                // The ordinal comparison means that changing only the letter case still counts as
                // a change and raises an event.
                if (string.Equals(_content, value)) return;
                _content = value;
                OnPropertyChanged();
            }
        }
        private string _tag;
        public string Tag
        {
            get => _tag;
            set
            {
                if (string.Equals(_tag, value)) return;
                _tag = value;
                OnPropertyChanged();
            }
        }
    }
}
