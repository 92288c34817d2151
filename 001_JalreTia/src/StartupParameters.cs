using System;

namespace JalreTia
{
    /// <summary>
    /// Класс параметров запуска программы.
    /// </summary>
    public class StartupParameters
    {
        /// <summary>
        /// Наименование сервера
        /// </summary>
        public string ServerName { get; private set; }

        /// <summary>
        /// Дата с
        /// </summary>
        public string StartDate { get; private set; }

        /// <summary>
        /// Дата по
        /// </summary>
        public string EndDate { get; private set; }

        /// <summary>
        /// Разбор переданных настроек.
        /// </summary>
        /// <param name="args"></param>
        public StartupParameters(string[] args)
        {
            LoadDefaults();

            ParseParameters(args);
        }

        /// <summary>
        /// Инициализация параметров по умолчанию
        /// </summary>
        public virtual void LoadDefaults()
        {
            ServerName = "NoServer";
            StartDate = "2000-01-01";
            EndDate = DateTime.Now.ToString("yyyy-MM-dd");
        }

        /// <summary>
        /// Разбор переданных параметров
        /// </summary>
        /// <param name="args"></param>
        protected virtual void ParseParameters(string[] args)
        {
            for (int i = 0; i < args.Length; i++)
            {
                string item = args[i];

                if (string.IsNullOrEmpty(item) || item.StartsWith("-") == false)
                    continue;

                string[] splittedParameter = item.Split(new char[] { ':' }, 2);
                if (splittedParameter.Length == 1)
                    ParseBooleanParameter(splittedParameter[0].Substring(1));
                else
                    ParseStringParameter(splittedParameter[0].Substring(1), splittedParameter[1].Trim());
            }
        }

        /// <summary>
        /// Has to be overriden in child classes to parse all parameters with boolean values.
        /// </summary>
        /// <param name="parameter">Parameter which value is to be parsed.</param>
        protected virtual void ParseBooleanParameter(string parameter)
        {
            if (string.IsNullOrEmpty(parameter))
                throw new ArgumentNullException("parameter");
        }

        /// <summary>
        /// Has to be overriden in child classes to parse all parameters with string values.
        /// </summary>
        /// <param name="parameter">Parameter which value is to be parsed.</param>
        /// <param name="value">Value of string parameter.</param>
        protected virtual void ParseStringParameter(string parameter, string value)
        {
            if (string.IsNullOrEmpty(parameter))
                throw new ArgumentNullException("parameter");

            switch (parameter.ToLower())
            {
                case "servername":
                    ServerName = value;
                    break;
                case "startdate":
                    StartDate = value;
                    break;
                case "enddate":
                    EndDate = value;
                    break;

            }
        }
    }
}
