namespace alpha400NetSO {
    /// <summary>
    ///   Класс ресурса со строгой типизацией для поиска локализованных строк и т.д.
    /// </summary>
    // Этот класс создан автоматически классом StronglyTypedResourceBuilder
    // с помощью такого средства, как ResGen или Visual Studio.
    // Чтобы добавить или удалить член, измените файл .ResX и снова запустите ResGen
    // с параметром /str или перестройте свой проект VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        /// <summary>
        ///   Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                   var temp = new global::System.Resources.ResourceManager("alpha400NetSO.Resources", typeof(Resources).Assembly);
                   resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Перезаписывает свойство CurrentUICulture текущего потока для всех
        ///   обращений к ресурсу с помощью этого класса ресурса со строгой типизацией.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Alpha-400.
        /// </summary>
        internal static string IDS_DEVICE_NAME {
            get {
                return ResourceManager.GetString("IDS_DEVICE_NAME", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Alpha-400 (ЕНВД).
        /// </summary>
        internal static string IDS_ENVD_DEVICE_NAME {
            get {
                return ResourceManager.GetString("IDS_ENVD_DEVICE_NAME", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Ошибка при выполнении операции: {0}.
        /// </summary>
        internal static string IDS_ERROR_TYPE_CAST {
            get {
                return ResourceManager.GetString("IDS_ERROR_TYPE_CAST", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Устройство не отвечает или запрошенный сервис недоступен..
        /// </summary>
        internal static string IDS_NO_SERVICE {
            get {
                return ResourceManager.GetString("IDS_NO_SERVICE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Чтение записей журнала...
        /// </summary>
        internal static string IDS_READING_JOURNAL {
            get {
                return ResourceManager.GetString("IDS_READING_JOURNAL", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Чтение настроек...
        /// </summary>
        internal static string IDS_READING_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_READING_OPTIONS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Чтение таблицы PLU...
        /// </summary>
        internal static string IDS_READING_PLU {
            get {
                return ResourceManager.GetString("IDS_READING_PLU", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Чтение списка заполненных записей PLU...
        /// </summary>
        internal static string IDS_READING_PLU_INDEX {
            get {
                return ResourceManager.GetString("IDS_READING_PLU_INDEX", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Чтение списка заполненных страниц отчетов Z ...
        /// </summary>
        internal static string IDS_READING_Z_REPORT_PAGE_LIST {
            get {
                return ResourceManager.GetString("IDS_READING_Z_REPORT_PAGE_LIST", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Запись таблицы PLU с таким кодом уже существует. Добавление невозможно..
        /// </summary>
        internal static string IDS_RECORD_ALREADY_EXISTS {
            get {
                return ResourceManager.GetString("IDS_RECORD_ALREADY_EXISTS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Поиск таблицы PLU....
        /// </summary>
        internal static string IDS_SEARCH_PLU_RECORD {
            get {
                return ResourceManager.GetString("IDS_SEARCH_PLU_RECORD", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Запись таблицы PLU с таким кодом не найдена..
        /// </summary>
        internal static string IDS_SEARCH_PLU_RECORD_ERROR {
            get {
                return ResourceManager.GetString("IDS_SEARCH_PLU_RECORD_ERROR", resourceCulture);
            }
        }

        /// <summary>
        ///   Ищет локализованную строку, похожую на Опрашиваемый коммуникационный порт занят другим приложением..
        /// </summary>
        internal static string IDS_STG_E_LOCKVIOLATION {
            get {
                return ResourceManager.GetString("IDS_STG_E_LOCKVIOLATION", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Запись настроек...
        /// </summary>
        internal static string IDS_WRITING_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_WRITING_OPTIONS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Запись таблицы PLU...
        /// </summary>
        internal static string IDS_WRITING_PLU {
            get {
                return ResourceManager.GetString("IDS_WRITING_PLU", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Запись индекса PLU...
        /// </summary>
        internal static string IDS_WRITING_PLU_INDEX {
            get {
                return ResourceManager.GetString("IDS_WRITING_PLU_INDEX", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на PLU.
        /// </summary>
        internal static string IDS_XLS_PLU_WORKSHEET_NAME {
            get {
                return ResourceManager.GetString("IDS_XLS_PLU_WORKSHEET_NAME", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на Отчеты Z.
        /// </summary>
        internal static string IDS_XLS_Z_PLU_WORKSHEET_NAME {
            get {
                return ResourceManager.GetString("IDS_XLS_Z_PLU_WORKSHEET_NAME", resourceCulture);
            }
        }
    }
}
