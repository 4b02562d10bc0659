namespace WebSocketClient {
	using System.Resources;
	using System.Runtime.CompilerServices;

	sealed class ConvertingDictionaryEnumerator : System.Collections.IDictionaryEnumerator {
		private WrapFunction _f;
		private System.Collections.IDictionaryEnumerator _idEnum = null;

		internal ConvertingDictionaryEnumerator(System.Collections.IDictionaryEnumerator idEnum,WrapFunction unc){
			_idEnum = idEnum;
			_f = unc;
		}

		/// <summary>
		/// Null values return null without calling the conversion, so _f never receives null.
		/// </summary>
		object M(object toBeConverted){
			return toBeConverted==null?null:_f(toBeConverted);
		}
	
		#region IDictionaryEnumerator Members

		public System.Collections.DictionaryEntry Entry {
			get {
				return new System.Collections.DictionaryEntry(Key,Value);
			}
		}

		public object Key {
			get {
				return _idEnum.Key;
			}
		}

		/// <summary>
		/// Converted again on every read; nothing is cached.
		/// </summary>
		public object Value {
			get {
				return M(_idEnum.Value);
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

		/// <summary>
		/// Yields the converted entry, so plain enumeration also sees converted values.
		/// </summary>
		public object Current {
			get {
				return Entry;
			}
		}
		#endregion
	}
}
