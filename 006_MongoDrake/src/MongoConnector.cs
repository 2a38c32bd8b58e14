using System;
using System.Collections.Generic;
using System.Data;
using MongoDB.Driver;
using MongoDB.Bson;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using MongoDB.Bson.Serialization;
using System.Threading.Tasks;
using System.Collections;
using System.Data.Common;
using System.Globalization;
using System.IO;
using MongoDB.Bson.IO;


namespace MongoDrake
{
	public class MongoConnector
	{
		private string dbName;
		private MongoClient client;
		private IMongoDatabase db;
		private DataTable infocampi;
		private int dominio;

		public string Trusts { get; set; }
		public MongoConnector(string connString, int dom = 0, DataTable fieldsData = null)
		{
			this.dbName = MongoUrl.Create(connString).DatabaseName;
			client = new MongoClient(connString);
			db = client.GetDatabase(dbName);
			dominio = dom;
			infocampi = fieldsData;
		}

		~MongoConnector()
		{
			this.client = null;
			this.db = null;
			this.dominio = 0;
			this.infocampi = null;
		}

		/// <summary>
		/// Questa funzione è utilizzata per il popolamento delle combobox (e sue derivate)
		/// </summary>
		/// <param name="table">tabella Mongo da interrogare</param>
		/// <param name="fieldText">campo da visualizzare nella combobox</param>
		/// <param name="fieldValue">campo da restituire in caso di selezione di un valore</param>
		/// <param name="filter">filtro da applicare alla risorsa</param>
		/// <returns></returns>
		
		public DataTable GetDrpDataMongo(string table, string fieldText, string fieldValue, string filter)
		{
			{
				//Riscriviamo i nomi dei campi togliendo l'alias della tabella, se presente
				//Se invece non c'è, ho qualche set di dati particolare

				if (fieldText.Contains("."))
					fieldText = fieldText.Split('.')[1];
				if (fieldValue.Contains("."))
					fieldValue = fieldValue.Split('.')[1];

				//Ora costruiamo la query
				DataTable dt = infocampi != null ? infocampi : new DataTable();
				var collection = db.GetCollection<BsonDocument>(table);
				//Creazione condizione e applicazione filtro dominio

				FilterDefinition<BsonDocument> filterCondition = Builders<BsonDocument>.Filter.Empty;
				filterCondition &= Builders<BsonDocument>.Filter.Eq("CRM_DOMINIO", dominio);
				//Escludo i record con Eliminato = 1 o Eliminato = null/non definito
				filterCondition &= Builders<BsonDocument>.Filter.Ne("ELIMINATO", 1)
								   | Builders<BsonDocument>.Filter.Eq("ELIMINATO", BsonNull.Value);

				//Applicazione filtro risorsa
				BuildFilter(ref filterCondition, filter, dt);

				//Costruiamo i campi da estrarre dalla tabella
				var projection = Builders<BsonDocument>.Projection
					.Include(c => c[fieldText])
					.Include(c => c[fieldValue])
					.Exclude(c => c["_id"]);
				//Associazione campi DB specifici con campi necessari alla combobox
				Dictionary<string, string> myFields = new Dictionary<string, string>();
				myFields.Add("TESTO", fieldText);
				myFields.Add("VALORE", fieldValue);

				DataTable dtFinal = new DataTable();
				dtFinal.Columns.Add("TESTO");
				dtFinal.Columns.Add("VALORE");

				collection.Find(filterCondition)
					.Project(projection)
					.ToList()
					.ForEach(rw =>
					{
						DataRow r = dtFinal.NewRow();
						foreach (var f in myFields)
						{
							if (rw.Elements.Any(x => x.Name.ToUpper() == f.Value.ToUpper()))
							{
								r[f.Key] = rw[f.Value].ToString();
							}
						}
						dtFinal.Rows.Add(r);
					});
				return dtFinal;
			}
		}

		public IMongoCollection<BsonDocument> GetCollection(string CollectionName)
		{
			return db.GetCollection<BsonDocument>(CollectionName);
		}

		/// <summary>
		/// Funzione di estrazione dati dalla Collection specificata, applicando Filtri, Lingua e Dominio dell'utente
		/// </summary>
		/// <param name="Ambito">Percorso della risorsa, nella forma Moduli\\Vend\\..\..</param>
		/// <param name="TabPrincipale">Collection da interrogare</param>
		/// <param name="Fields">Risultato estratto dalla Query</param>
		/// <param name="Filter">Codificato nella forma [&&|$$][campo]§[Operatore]§[Valore]§.....(possibilità di concatenare più filtri consecutivi)</param>
		/// <returns></returns>
		/// 
		public DataTable GetDatiMongo(string Ambito, string TabPrincipale, List<string> Fields, string Filter, int Page, int PageSize, string Key, string lingua = "")
		{
			return GetDatiMongoAsync(Ambito, TabPrincipale, Fields, Filter, Page, PageSize, Key, lingua).Result;
		}

		private async Task<DataTable> GetDatiMongoAsync(string Ambito, string TabPrincipale, List<string> Fields, string Filter, int Page, int PageSize, string Key, string lingua = "")
		{
			int step = 0;
			try
			{
				DataTable dtFinal;
				
				FindOptions opt = new FindOptions();
				opt.BatchSize = 10000;
				DataTable infocampitemp = this.infocampi != null ? this.infocampi : new DataTable();
				step = 1;
				var collection = db.GetCollection<BsonDocument>(TabPrincipale);
				var filterCondition = Builders<BsonDocument>.Filter.Empty;

				step = 2;
				//Creazione condizione e applicazione filtro dominio
				
				if(this.Trusts == null) filterCondition &= Builders<BsonDocument>.Filter.Eq("CRM_DOMINIO", FormatValue("CRM_DOMINIO", this.dominio.ToString(), infocampitemp));
				else
				{
					filterCondition &= Builders<BsonDocument>.Filter.In("CRM_DOMINIO", FormatList("CRM_DOMINIO", this.Trusts.Replace(",", ";"), infocampitemp));
				}
				step = 3;
				//Escludo i record con Eliminato = 1 o Eliminato = null/non definito
				filterCondition &= Builders<BsonDocument>.Filter.Ne("ELIMINATO", FormatValue("ELIMINATO", "1", infocampitemp))
								   | Builders<BsonDocument>.Filter.Eq("ELIMINATO", BsonNull.Value);
				step = 4;
				//Associazione campi DB conla logica di struttura per tipologia
				Dictionary<string, string> fieldTypes = new Dictionary<string, string>();
				step = 5;
				//Applicazione filtro chiave o risorsa
				if (string.IsNullOrEmpty(Key))
				{
					BuildFilter(ref filterCondition, Filter, infocampitemp);
					step = 6;
				}
				else
				{
					filterCondition &= Builders<BsonDocument>.Filter.Eq("CRM_CHIAVETAB", FormatValue("CRM_CHIAVETAB", Key, infocampitemp));
					step = 7;
				}
				//Costruiamo i campi da estrarre dalla tabella

				var projection = Builders<BsonDocument>.Projection
					.Include(c => c["CRM_CHIAVETAB"])
					.Include(c => c["CRM_DOMINIO"])
					.Exclude(c => c["_id"]);
				step = 9;

				//Associazione campi DB Laplogica di struttura per tipologia

				dtFinal = new DataTable();
				//Aggiungiamo Trattamento potenziali prefissi TAB_ di Drake

				List<string> myFields = new List<string>(Fields);
				if (!myFields.Any(f => f.ToUpper().Split('.')[1] == "CRM_CHIAVETAB"))
					myFields.Add("v" + TabPrincipale + ".CRM_CHIAVETAB");
				if (!myFields.Any(f => f.ToUpper().Split('.')[1] == "CRM_DOMINIO"))
					myFields.Add("v" + TabPrincipale + ".CRM_DOMINIO");
				step = 9;
				//Aggiungiamo via via i campi richiesti
				foreach (string f in myFields)
				{
					if (f.Split('.')[1].ToUpper() != "CRM_CHIAVETAB" && f.Split('.')[1].ToUpper() != "CRM_DOMINIO")
					{
						projection = projection.Include(c => c[f.Split('.')[1]]);
					}
					var fl = infocampitemp.AsEnumerable().Where(row => row["CODICE"].ToString().ToUpper() == f.Split('.')[1].ToUpper()).FirstOrDefault();
					if (!fieldTypes.ContainsKey(f.Split('.')[1]))
						fieldTypes.Add(f.Split('.')[1], fl["TIPO"].ToString().ToUpper());
					if (!dtFinal.Columns.Contains(f))
					{
						dtFinal.Columns.Add(f);
						if (!dtFinal.Columns.Contains(f.Split('.')[1]))
							if (f.Split('.')[1].ToUpper() == "CRM_CHIAVETAB" || f.Split('.')[1].ToUpper() == "CRM_DOMINIO")
								dtFinal.Columns.Add(f.Split('.')[1]);
					}

				}
				//Creazione elemento asincrono per elaborazione righe

				var rows = collection.Find(filterCondition, opt)
							 .Skip(Page * PageSize)
							 .Limit(PageSize > 0 ? PageSize : (int?)null)
							 .Project(projection);
				step = 10;
				Dictionary<string, int> dictColumns = new Dictionary<string, int>();
				for (var i = 0; i < dtFinal.Columns.Count; i++)
				{
					dictColumns.Add(dtFinal.Columns[i].ColumnName, i);
				}
				step = 11;

				// Create a cursor
				var cursor = await rows.ToCursorAsync().ConfigureAwait(false);
				// Create a list to store the tasks
				var tasks = new List<Task<DataRow[]>>();

				step = 12;
				while (await cursor.MoveNextAsync().ConfigureAwait(false))
				{
					var batch = cursor.Current;
					tasks.Add(Task.Run(async () =>
					{
						// Process each batch asynchronously
						var dtRows = await Task.WhenAll(batch.Select(b => createRow(b, dtFinal, myFields, fieldTypes, dictColumns)));

						return dtRows;
					}));
				}
				// Wait for all tasks to complete
				step = 13;
				
				DataRow[][] dtGroup = await Task.WhenAll(tasks).ConfigureAwait(false);
				step = 14;
				foreach (DataRow[] dtRow in dtGroup)
				{
					foreach(DataRow dr in dtRow)
					dtFinal.Rows.Add(dr);
				}
				step = 5;
				dtFinal.TableName = "Contenuto";
				infocampitemp.Dispose();
				collection = null;
				

				return dtFinal.Copy();
			}
			catch (Exception ex)
			{
				throw new Exception(ex.Message + "\n" + step.ToString());
			}
		}

		private async Task<DataRow> createRow(BsonDocument rw, DataTable dt, List<string> myFields, Dictionary<string, string> fieldTypes, Dictionary<string, int> dictColumns)
		{
					DataRow dr;
					lock (dt)
					{
						dr = dt.NewRow();
						dr.BeginEdit();
					}
					await Task.Run(() =>
					{
						Parallel.ForEach(myFields, new ParallelOptions { MaxDegreeOfParallelism = 5 }, f =>
						{
							string fldName = f.Split('.')[1];
							if (rw.Names.Contains(fldName) && rw[fldName] != BsonNull.Value)
							{
								if (rw.Elements.Any(x => x.Name.ToUpper() == fldName.ToUpper()))
								{
									object manV;
									switch (fieldTypes[fldName].ToString().ToUpper())
									{
										case "VARCHAR":
											manV = rw[fldName];
											break;
										case "INT":
											manV = int.Parse(rw[fldName].ToString(), CultureInfo.InvariantCulture);
											break;
										case "DECIMAL":
											manV = Math.Round(Decimal.Parse(rw[fldName].ToString(), CultureInfo.InvariantCulture), 4);
											break;
										case "DATETIME":
											manV = DateTime.Parse(rw[fldName].ToString(), CultureInfo.InvariantCulture);
											break;
										case "DATE":
											manV = DateTime.Parse(rw[fldName].ToString(), CultureInfo.InvariantCulture);
											break;
										case "HTML":
											manV = rw[fldName];
											break;
										case "FILE":
											manV = rw[fldName];
											break;
										default:
											manV = rw[fldName];
											break;
									}
									lock (dt)
									{
										if (dr.Table.Columns.Contains(fldName)) dr[dictColumns[fldName]] = manV;

										dr[dictColumns[f]] = manV;
									}
								}
							}
						});
					}).ConfigureAwait(false);
					lock (dt)
					{
						dr.EndEdit();
					}
					return dr;
		}

		/// <summary>
		/// Restituisce un oggetto ObjectID in base alla stringa da convertire
		/// </summary>
		/// <param name="value">Valore da convertire</param>
		/// <param name="isObjectId">Identifica il convertiro da usare - Bool</param>
		/// <returns></returns>
		/// 
		public object GetIdByString(string value, bool isObjectId = false)
		{
			if (isObjectId) return new ObjectId(value); else return value;
		}

		/// <summary>
		/// Funzione di salvataggio dati da form in Mongo
		/// </summary>
		/// <param name="TabPrincipale"></param>
		/// <param name="Ambito"></param>
		/// <param name="Modulo"></param>
		/// <param name="Chiave"></param>
		/// <param name="DataToSave"></param>
		/// <param name="isNew"></param>

		public void SaveData(string TabPrincipale, string Ambito, string Modulo, string Chiave, string[][] DataToSave, bool isNew)
		{

			var collection = db.GetCollection<BsonDocument>(TabPrincipale);
			string[] data = DataToSave.SelectMany(p => p).ToArray();
			DataTable dt = infocampi != null ? infocampi : new DataTable();
			if (isNew)
			{
				bool reply = MongoInsert(collection, data, Chiave, dt);
				if (!reply) throw new Exception("ERR [ins_1]: Documento non inserito in " + TabPrincipale);
			}
			else
			{
				UpdateResult ur = MongoUpdate(collection, data, Chiave, dt);
				if (ur.MatchedCount == 0 && ur.ModifiedCount == 0)
				{
					bool reply = MongoInsert(collection, data, Chiave, dt);
					if (!reply) throw new Exception("ERR [ins_2]: Documento non inserito in " + TabPrincipale);
				}
			}

		}

		/// <summary>
		/// Esegue l'inserimento del record in Mongo
		/// </summary>
		/// <param name="collection">collection di riferimento</param>
		/// <param name="data">dati da scrivere</param>
		/// <param name="key">chiave del record</param>
		/// <param name="info">informazioni sui campi</param>
		/// <returns></returns>
		/// 
		private bool MongoInsert(IMongoCollection<BsonDocument> collection, string[] data, string key, DataTable info)
		{
			BsonDocument doc = new BsonDocument();
			bool hasEliminato = false, hasChiavetab = false;
			string fldName;
			for (int i = 0; i < data.Length; i += 2)
			{
				if (string.IsNullOrEmpty(data[i]))
				{
					break;
				}
				else
				{
					fldName = data[i].Split('.')[1];
					string sourceCampo = info.AsEnumerable().Where(f => f["CODICE"].ToString().ToUpper() == fldName.ToUpper()).FirstOrDefault()["CODICE"].ToString();
					//Formattiamo i valori dei field in base al tipo, prima di scrivere il record				
					doc.Add(sourceCampo, BsonValue.Create(FormatValue(fldName, (fldName.ToUpper() == "CRM_CHIAVETAB" && (data[i + 1].ToUpper() == "AUTOMATICO" || data[i + 1] == "")) ? key : data[i + 1], info)));
					//Controlliamo se abbiamo aggiunto il campo ELIMINATO e CRM_CHIAVETAB
					if (fldName.ToUpper() == "CRM_CHIAVETAB") hasChiavetab = true;
					if (fldName.ToUpper() == "ELIMINATO") hasEliminato = true;
				}
			}

			//Settiamo il campo di default Eliminato a 0 se non specificato, ovvero non eliminato

			if (!hasEliminato) doc.Add("ELIMINATO", BsonValue.Create(0));
			if (!hasChiavetab) doc.Add("CRM_CHIAVETAB", BsonValue.Create(key));

			try
			{
				collection.InsertOne(doc);
				return true;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}

		/// <summary>
		/// Esegue l'aggiornamento del record in Mongo
		/// </summary>
		/// <param name="collection">collection di riferimento</param>
		/// <param name="data">dati da scrivere</param>
		/// <param name="key">chiave del record</param>
		/// <param name="info">informazioni sui campi</param>
		/// <returns></returns>
		/// 
		private UpdateResult MongoUpdate(IMongoCollection<BsonDocument> collection, string[] data, string key, DataTable info)
		{
			//Eseguo l'aggiornamento del record cercato sulla chiavetab 

			var update = Builders<BsonDocument>.Update.Set("CRM_CHIAVETAB", key);
			string fldName;
			for (int i = 0; i < data.Length; i += 2)
			{
				if (string.IsNullOrEmpty(data[i]))
				{
					break;
				}
				else
				{
					fldName = data[i].Split('.')[1];
					string sourceCampo = info.AsEnumerable().Where(f => f["CODICE"].ToString().ToUpper() == fldName.ToUpper()).FirstOrDefault()["CODICE"].ToString();
					//Formattiamo i valori dei field in base al tipo, prima di scrivere il record
					update = update.Set(sourceCampo, BsonValue.Create(FormatValue(fldName, data[i + 1], info)));
				}
			}

			var filter = Builders<BsonDocument>.Filter.Eq(d=>d["CRM_CHIAVETAB"], key);
			return collection.UpdateOne(filter, update);
		}

		/// <summary>
		/// Questa funzione estrae un documento Json e lo inserisce in bulk nella Collection passata come parametro
		/// </summary>
		/// <param name="table">Nome Collection destinazione</param>
		/// <param name="data">Documento Json da inserire</param>
		/// <returns>Report esito importazione</returns>
		public string BulkInsertJson(string table, string data)
		{
			return BulkInsertJson(table, BsonSerializer.Deserialize<List<System.Collections.Hashtable>>(data));
		}

		/// <summary>
		/// Questa funzione estrae una List<HashTable> e lo inserisce in bulk nella Collection passata come parametro
		/// </summary>
		/// <param name="table">Nome Collection destinazione</param>
		/// <param name="data">Documento Json da inserire</param>
		/// <returns>Report esito importazione</returns>
		public string BulkInsertJson(string table, List<System.Collections.Hashtable> data)
		{
			try
			{
			    long insertedCount = 0;
				long modifiedCount = 0;
				var collection = db.GetCollection<BsonDocument>(table);
				var requests = new List<WriteModel<BsonDocument>>();
				var documents = data.Select(d => d.ToBsonDocument());
				foreach (var x in documents)
				{
					var replaceDoc = (BsonDocument)x.DeepClone();
					replaceDoc.Remove("__type");
					requests.Add(new ReplaceOneModel<BsonDocument>(
						new BsonDocumentFilterDefinition<BsonDocument>(new BsonDocument("_id", x["_id"].AsString)),
						replaceDoc)
					{
						IsUpsert = true
					});
				}

				if (requests.Count > 0)
				{
					var result = collection.BulkWrite(requests);
					insertedCount =result.InsertedCount;
					modifiedCount = result.ModifiedCount;
					return $"{insertedCount} inserted, {modifiedCount} updated";
						
				}

				return "Nessun record da importare";
			}
			catch (Exception ex)
			{
				return ex.Message;
			}
		}

		/// <summary>
		/// Questa funzione estrae una List<HashTable> e lo elimina in bulk nella Collection passata come parametro
		/// </summary>
		/// <param name="table">Nome Collection destinazione</param>
		/// <param name="data">Documento Json da eliminare</param>
		/// <returns>Report esito eliminazione</returns>
		public string BulkDeleteJson(string table, string data)
		{
			try
			{
				long deletedCount = 0;
				var collection = db.GetCollection<BsonDocument>(table);
				var requests = new List<WriteModel<BsonDocument>>();
				List<BsonDocument> documents = BsonSerializer.Deserialize<List<BsonDocument>>(data);
				foreach (var x in documents)
				{
					var replaceDoc = (BsonDocument)x.DeepClone();
					replaceDoc.Remove("__type");
					requests.Add(new DeleteManyModel<BsonDocument> (
						new BsonDocumentFilterDefinition<BsonDocument>(replaceDoc)));
				}
				
				if (requests.Count > 0)
				{
					var result = collection.BulkWrite(requests);
					deletedCount = result.DeletedCount;
					return $"{deletedCount} deleted";

				}

				return "Nessun record da eliminare";
			}
			catch (Exception ex)
			{
				return ex.Message;
			}
		}

		/// <summary>
		/// Traduce il filtro in codifica risorsa, anziché in id dei campi
		/// </summary>
		/// <param name="filter">filtro ricerca col formato del filtro Griglia</param>
		/// <param name="dtFields">MemTable dei campi Drake</param>
		/// <returns></returns>
		/// 
		public static string ParseFiltroRicerca(string filter, DataTable dtFields)
		{
			string Filtro = "";
			string[] fltrs = filter.Split('\\');
			foreach (string fl in fltrs)
			{
				if (string.IsNullOrEmpty(fl))
				{
					break;
				}
				else
				{
					string[] splitted = fl.Split('|');
					Filtro += "&&§";
					Filtro += dtFields.AsEnumerable().Where(f => f["ID"].ToString() == splitted[0]).FirstOrDefault()["fieldName"].ToString().Replace("[", "").Replace("]", "") + "§";
					string op = GetFilterOperator(splitted[1]);
					Filtro += op + "§";
					Filtro += GetFilterValue(splitted[2]) + (op.EndsWith(">?<") ? ";" + GetFilterValue(splitted[3]) : "") + "§";
				}
			}
			return Filtro;
		}

		/// <summary>
		/// Format record value according to field type
		/// </summary>
		/// <param name="field">Field name</param>
		/// <param name="value">Field value</param>
		/// <param name="dtFields">Infos Table</param>

		private object FormatValue(string field, string value, DataTable dtFields)
		{
			
			string myNullText = "#NULL#";
			var dataType = dtFields.AsEnumerable().Where(f => f["CODICE"].ToString().ToUpper() == field.ToUpper()).FirstOrDefault();
			bool result = true;
			switch (dataType?["TIPO"].ToString().ToUpper())
			{
				case "VARCHAR":
					return (value == myNullText ? null : value.ToString());
				case "INT":
                    int intValue = 0;
					result = int.TryParse(value, out intValue);
					if (result) return intValue;
					return (value == myNullText ? (int?)null : (int?)0);
				case "DECIMAL":
                    double xField = 0;
					result = double.TryParse(value, out xField);
					if (result) return xField;
					return (value == myNullText ? (decimal?)null : (decimal?)0);
				case "DATETIME":
					DateTime valDatetime = DateTime.Parse("1900-01-01");
					result = DateTime.TryParse(value, out valDatetime);
					if (result) return valDatetime;
					return null;
				case "DATE":
					DateTime valDate = DateTime.Parse("1900-01-01");
					result = DateTime.TryParse(value, out valDate);
					if (result) return valDate;
					return null;
				case "HTML":
					return (value == myNullText ? null : value.ToString());
				case "FILE":
					return (value == myNullText ? null : value.ToString());
				default:
					return (value == myNullText ? null : value.ToString());
			}
		}

		/// <summary>
		/// Format a record value list according to field type
		/// </summary>
		/// <param name="field">Field name</param>
		/// <param name="value">Field value</param>
		/// <param name="dtFields">Infos Table</param>

		private List<object> FormatList(string field, string value, DataTable dtFields)
		{
			var dataType = dtFields.AsEnumerable().Where(f => f["CODICE"].ToString().ToUpper() == field.ToUpper()).FirstOrDefault();
			bool result = true;
			switch (dataType?["TIPO"].ToString().ToUpper())
			{
				case "VARCHAR":
					return value.Split(';').Select(s => (object)s.ToString()).ToList();
				case "INT":
					return value.Split(';').Select(s => {
                        int intValue = 0;
						result = int.TryParse(s, out intValue);
						if (result) return (object) intValue; else return (object)0;
					} ).ToList();
				case "DECIMAL":
					return value.Split(';').Select(s => {
						decimal decimalValue = 0;
						result = decimal.TryParse(s, out decimalValue);
						if (result) return (object)decimalValue; else return (object)0;
					}).ToList();
				case "DATETIME":
					return value.Split(';').Select(s => {
                        DateTime valDatetime = DateTime.Parse("1900-01-01");
						result = DateTime.TryParse(s, out valDatetime);
						if (result) return (object)valDatetime; else return (object)DateTime.Parse("1900-01-01");
					} ).ToList();
				case "DATE":
					return value.Split(';').Select(s =>
					{
						DateTime valDate = DateTime.Parse("1900-01-01");
						result = DateTime.TryParse(s, out valDate);
						if (result) return (object)valDate; else return (object)DateTime.Parse("1900-01-01");
					}).ToList();
				case "HTML":
					return value.Split(';').Select(s => (object)s.ToString()).ToList();
				case "FILE":
					return value.Split(';').Select(s => (object)s.ToString()).ToList();
				default:
					return value.Split(';').Select(s => (object)s.ToString()).ToList();
			}
		}

		/// <summary>
		/// Fa il replace dei caratteri speciali per le ricerche RegEx
		/// </summary>
		/// <param name="field">Field name</param>
		/// <param name="value">Field value to regex</param>
		/// <param name="dtFields">Infos Table</param>
		/// <returns></returns>
		private object FormatRegexValue(string field, string value, DataTable dtFields)
		{

			var dataType = dtFields.AsEnumerable().Where(f => f["CODICE"].ToString().ToUpper() == field.ToUpper()).FirstOrDefault();
			string retString = value;

			string[] escapeChar = new string[] {"\\",",",".","\"","'","^","$","!","?","+","-","*","/","#","@","|","{","}","(",")","[","]","°","%" };
			foreach( string s in escapeChar)
			{
				retString = retString.Replace(s, @"\" + s);
			}
			return retString;
		}

		/// <summary>
		/// Traduce le stringhe di filtro di Drake in valori Mongo
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		private static string GetFilterValue(string value)
		{
			string Filtro = "";
			bool quotationOn = false;
			char lastChar = ' ';
			foreach (char c in value.ToCharArray())
			{
				if (c == '\'')
				{
					quotationOn = !quotationOn;
					if (lastChar == c & quotationOn)
					{
						Filtro += c.ToString();
						continue;
					}
				}
				else if (c == ',')
					if (quotationOn) Filtro += c.ToString();
					else Filtro += ";";
				else
					Filtro += c.ToString();
				lastChar = c;
			}
			return Filtro;
		}

		/// <summary>
		/// Traduce le stringhe di operatore di Drake in valori Mongo
		/// </summary>
		/// <param name="drakeOperator"></param>
		/// <returns></returns>
		/// 
		private static string GetFilterOperator(string drakeOperator)
		{
			//Dobbiamo gestire la roba effettivamente strana
			drakeOperator = drakeOperator.Trim().ToUpper();
			if (drakeOperator.EndsWith("NOT # LIKE ('?')")) return "!=";
			else if (drakeOperator.EndsWith("# LIKE ('?')")) return "="; //Famolo diventare un Eq piuttosto che Where
			else if (drakeOperator.EndsWith("NOT # LIKE ('%?%')")) return "!%?%";// Tutto il filtro non è contenuto
			else if (drakeOperator.EndsWith("# LIKE ('%?%')")) return "%?%";// Tutto il filtro è contenuto
			else if (drakeOperator.EndsWith("NOT # LIKE ('?%')")) return "!?%";//non inizia per
			else if (drakeOperator.EndsWith("# LIKE ('?%')")) return "?%";//inizia per
			else if (drakeOperator.EndsWith("NOT # LIKE ('%?')")) return "!%?";//non termina per
			else if (drakeOperator.EndsWith("# LIKE ('%?')")) return "%?";//termina per
			else if (drakeOperator.EndsWith("NOT # IN (?)")) return "!()";
			else if (drakeOperator.EndsWith("# IN (?)")) return "()";
			else if (drakeOperator.EndsWith(">= ?")) return ">=";
			else if (drakeOperator.EndsWith("<= ?")) return "<=";
			else if (drakeOperator.EndsWith("<> ?")) return "!=";
			else if (drakeOperator.EndsWith("= ?")) return "=";
			else if (drakeOperator.EndsWith("> ?")) return ">";
			else if (drakeOperator.EndsWith("< ?")) return "<";
			else if (drakeOperator.EndsWith("BETWEEN ? AND ?") && drakeOperator.StartsWith("NOT")) return "!>?<";
			else if (drakeOperator.EndsWith("BETWEEN ? AND ?")) return ">?<";
			else return "=";
		}

		/// <summary>
		/// Build the filter to apply on the output records
		/// </summary>
		/// <param name="condition">Condition built for filtering</param>
		/// <param name="Filter">Data to serialize</param>
		/// <param name="dtFields">Infos table</param>
		private void BuildFilter(ref FilterDefinition<BsonDocument> condition, string Filter, DataTable dtFields)
		{
			string sFilter = "";
			var baseCondition = condition;
			//Verifichiamo se ci sono filtri di grigli da inserire.
			if (Filter.StartsWith("{") && Filter.EndsWith("}") || Filter.StartsWith("[") && Filter.EndsWith("]"))
			{
				//Abbiamo filtri di grigli nel campo filtro - Dobbiamo elaborarli 
				JavaScriptSerializer dse = new JavaScriptSerializer();
				dynamic o = dse.Deserialize<Dictionary<string, string>>(Filter);
				sFilter = o["FILTROGRIGLIA"].ToString().Trim();
			}
			else
			{
				sFilter = Filter;
			}
			//Eliminiamo eventuali Signs di inizio Filtro che possono generare comportamenti non voluti
			if (sFilter.StartsWith("§"))
			{
				sFilter = sFilter.TrimStart('§');
			}

			string[] splittedFilters = sFilter.Split(new string[] { "§" }, StringSplitOptions.None);
			int i = 0;
			while (i < splittedFilters.Length)
			{

				if (i + 4 > splittedFilters.Length) return;
				string userFilter = splittedFilters[i];
				string field = splittedFilters[i + 1];
				string uop = splittedFilters[i + 2];
				string val = splittedFilters[i + 3];
				if (field.Contains(".")) field = field.Split('.')[1]; //Eliminiamo gli alias della tabella, se presenti, per il filtro sulla collection
				if (val == "")
				{
				}
				else
				{
					FilterDefinition<BsonDocument> f;
					switch (uop)
					{
						case "=":
							f = Builders<BsonDocument>.Filter.Eq(field, FormatValue(field, val, dtFields));
							break;
						case "!=":
							f = Builders<BsonDocument>.Filter.Ne(field, FormatValue(field, val, dtFields));
							break;
						case ">=":
							f = Builders<BsonDocument>.Filter.Gte(field, FormatValue(field, val, dtFields));
							break;
						case ">":
							f = Builders<BsonDocument>.Filter.Gt(field, FormatValue(field, val, dtFields));
							break;
						case "<=":
							f = Builders<BsonDocument>.Filter.Lte(field, FormatValue(field, val, dtFields));
							break;
						case "<":
							f = Builders<BsonDocument>.Filter.Lt(field, FormatValue(field, val, dtFields));
							break;
						case "()":
							f = Builders<BsonDocument>.Filter.In(field, FormatList(field, val, dtFields));
							break;
						case "!()":
							f = Builders<BsonDocument>.Filter.Nin(field, FormatList(field, val, dtFields));
							break;
						case "?%":
							f = Builders<BsonDocument>.Filter.Regex(field, new BsonRegularExpression("^" + FormatRegexValue(field, val, dtFields).ToString(), "i"));
							break;
						case "!?%":
							f = Builders<BsonDocument>.Filter.Not(Builders<BsonDocument>.Filter.Regex(field, new BsonRegularExpression("^" + FormatRegexValue(field, val, dtFields).ToString(), "i")));
							break;
						case "%?":
							f = Builders<BsonDocument>.Filter.Regex(field, new BsonRegularExpression(FormatRegexValue(field, val, dtFields).ToString() + "$", "i"));
							break;
						case "!%?":
							f = Builders<BsonDocument>.Filter.Not(Builders<BsonDocument>.Filter.Regex(field, new BsonRegularExpression(FormatRegexValue(field, val, dtFields).ToString() + "$", "i")));
							break;
						case "%?%":
							f = Builders<BsonDocument>.Filter.Regex(field, new BsonRegularExpression(FormatRegexValue(field, val, dtFields).ToString(), "i") );
							break;
						case "!%?%":
							f = Builders<BsonDocument>.Filter.Not(Builders<BsonDocument>.Filter.Regex(field, new BsonRegularExpression(FormatRegexValue(field, val, dtFields).ToString(), "i")));
							break;
						case ">?<":
							f = Builders<BsonDocument>.Filter.Gte(field, FormatList(field, val, dtFields).First()) & Builders<BsonDocument>.Filter.Lte(field, FormatList(field, val, dtFields).Last());
							break;
						case "!>?<":
							f = Builders<BsonDocument>.Filter.Not(Builders<BsonDocument>.Filter.Gte(field, FormatList(field, val, dtFields).First()) & Builders<BsonDocument>.Filter.Lte(field, FormatList(field, val, dtFields).Last()));
							break;
						default:
							f = Builders<BsonDocument>.Filter.Empty;
							break;
					}
					switch (userFilter)
					{
						case "&&":
							condition &= f;
							break;
						case "||":
							condition = baseCondition & (condition | f);
							break;
						default:
							break;
					}
				}
				i += 4;
			}
		}

		/// <summary>
		/// Convert a list of hashtables to a DataTable
		/// </summary>
		/// <param name="htIn">Source data</param>
		/// <param name="DoReplace">Execute replace of some characters</param>
		/// <returns></returns>

		private async Task<DataTable> ConvertHashTableToDataTable(List<System.Collections.Hashtable> htIn, bool DoReplace = false)
		{
			DataTable dt = new DataTable();
			await Task.Run(() =>
			{
				DataColumn dtc;

				foreach (string key in htIn[0].Keys)
				{
					if (DoReplace)
					{
						dtc = new DataColumn(key.Replace("$", "."));
					}
					else
					{
						dtc = new DataColumn(key);
					}
					dt.Columns.Add(dtc);
				}
				foreach (System.Collections.Hashtable row in htIn)
				{
					DataRow dr = dt.NewRow();
					foreach (var key in row.Keys)
					{
						if (DoReplace)
						{
							dr[key.ToString().Replace("$", ".")] = row[key].ToString();
						}
						else
						{
							dr[key.ToString()] = row[key].ToString();
						}
					}
					dt.Rows.Add(dr);
				}
			}).ConfigureAwait(false);
			return dt;
		}
	}
}
