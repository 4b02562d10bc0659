/*
 * Wraps a dictionary enumerator so that keys pass through unchanged while each value goes through
 * the supplied conversion when read. Movement and reset are handed to the wrapped enumerator.
 */
namespace WebSocketClient {
	using System.Resources;
	using System.Runtime.CompilerServices;

	sealed class ConvertingDictionaryEnumerator : System.Collections.IDictionaryEnumerator {
		private WrapFunction _convert;
		private System.Collections.IDictionaryEnumerator _idEnum = null;

		internal ConvertingDictionaryEnumerator(System.Collections.IDictionaryEnumerator idEnum,WrapFunction convert){
			_idEnum = idEnum;
			_convert = convert;
		}

		/// <summary>
		/// Null values return null without calling the conversion, so _convert never receives null.
		/// </summary>
		object ConvertValue(object toBeConverted){
			return toBeConverted==null?null:_convert(toBeConverted);
		}
	
		#region IDictionaryEnumerator Members

		public System.Collections.DictionaryEntry Entry {
			get {
				// A new entry is built from Key and Value on each access, so the conversion runs
				// again every time and nothing is cached.
				return new System.Collections.DictionaryEntry(Key,Value);
			}
		}

		public object Key {
			get {
				return _idEnum.Key;
			}
		}

		public object Value {
			get {
				return ConvertValue(_idEnum.Value);
			}
		}

		#endregion

		#region IEnumerator Members

		public bool MoveNext() {
			return _idEnum.MoveNext();
		}

		public void Reset() {
			_idEnum.Reset();
		}

		public object Current {
			get {
				// Returns the boxed converted entry, as non-generic dictionary enumeration
				// expects.
				return Entry;
			}
		}
		#endregion
	}
}
