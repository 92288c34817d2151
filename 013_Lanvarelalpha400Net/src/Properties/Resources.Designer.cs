namespace Lanvarel.alpha400Net.Properties
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute, global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Lanvarel.alpha400Net.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }
        internal static string IDS_DPT_AUTHORIZE
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_AUTHORIZE", resourceCulture);
            }
        }
        internal static string IDS_DPT_CLOSED
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_CLOSED", resourceCulture);
            }
        }
        internal static string IDS_DPT_DEFAULT_NAME
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_DEFAULT_NAME", resourceCulture);
            }
        }
        internal static string IDS_DPT_DOC_CLOSE
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_DOC_CLOSE", resourceCulture);
            }
        }
        internal static string IDS_DPT_FIXED_PRICE
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_FIXED_PRICE", resourceCulture);
            }
        }
        internal static string IDS_DPT_INPUT_X
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_INPUT_X", resourceCulture);
            }
        }
        internal static string IDS_DPT_NO_NALOGS
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_NO_NALOGS", resourceCulture);
            }
        }
        internal static string IDS_DPT_NOT_NULL
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_NOT_NULL", resourceCulture);
            }
        }
        internal static string IDS_DPT_OPEN_PRICE
        {
            get
            {
                return ResourceManager.GetString("IDS_DPT_OPEN_PRICE", resourceCulture);
            }
        }
        internal static string IDS_DUPLICATE_SO_ASSEMBLY
        {
            get
            {
                return ResourceManager.GetString("IDS_DUPLICATE_SO_ASSEMBLY", resourceCulture);
            }
        }
        internal static string IDS_ECR_REGISTRY_KEY
        {
            get
            {
                return ResourceManager.GetString("IDS_ECR_REGISTRY_KEY", resourceCulture);
            }
        }
        internal static string IDS_ERR_FAILED_TO_OPEN_ASSEMBLY_REGKEY
        {
            get
            {
                return ResourceManager.GetString("IDS_ERR_FAILED_TO_OPEN_ASSEMBLY_REGKEY", resourceCulture);
            }
        }
        internal static string IDS_ERROR
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR", resourceCulture);
            }
        }
        internal static string IDS_ERROR_BDEC_INVALID
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_BDEC_INVALID", resourceCulture);
            }
        }
        internal static string IDS_ERROR_BOX_OF
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_BOX_OF", resourceCulture);
            }
        }
        internal static string IDS_ERROR_CALC_OF
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_CALC_OF", resourceCulture);
            }
        }
        internal static string IDS_ERROR_CALC_ZERO_DIV
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_CALC_ZERO_DIV", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DATE
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DATE", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DATE_TIME
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DATE_TIME", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DOC_TO_CLOSE
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DOC_TO_CLOSE", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DPT_CLOSED
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DPT_CLOSED", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DPT_FIX
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DPT_FIX", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DPT_X
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DPT_X", resourceCulture);
            }
        }
        internal static string IDS_ERROR_DSC_FIXED
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_DSC_FIXED", resourceCulture);
            }
        }
        internal static string IDS_ERROR_EKLZ_DOC_TOTAL
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_EKLZ_DOC_TOTAL", resourceCulture);
            }
        }
        internal static string IDS_ERROR_FN_ASCCESS
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_FN_ASCCESS", resourceCulture);
            }
        }
        internal static string IDS_ERROR_FUNC_NOT_SELECTED
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_FUNC_NOT_SELECTED", resourceCulture);
            }
        }
        internal static string IDS_ERROR_HALO_FORMAT
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_HALO_FORMAT", resourceCulture);
            }
        }
        internal static string IDS_ERROR_HALO_OF
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_HALO_OF", resourceCulture);
            }
        }
        internal static string IDS_ERROR_INPUT_TYPE
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_INPUT_TYPE", resourceCulture);
            }
        }
        internal static string IDS_ERROR_KEY_NOT_SELECTED
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_KEY_NOT_SELECTED", resourceCulture);
            }
        }
        internal static string IDS_ERROR_KEY_POS
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_KEY_POS", resourceCulture);
            }
        }
        internal static string IDS_ERROR_KKM_BLOCKED
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_KKM_BLOCKED", resourceCulture);
            }
        }
        internal static string IDS_ERROR_KKM_UNKNOWN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_KKM_UNKNOWN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_KL_END
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_KL_END", resourceCulture);
            }
        }
        internal static string IDS_ERROR_NFOUND
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_NFOUND", resourceCulture);
            }
        }
        internal static string IDS_ERROR_NULL_PRICE
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_NULL_PRICE", resourceCulture);
            }
        }
        internal static string IDS_ERROR_OP_STATUS
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_OP_STATUS", resourceCulture);
            }
        }
        internal static string IDS_ERROR_PAPER_OUT
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_PAPER_OUT", resourceCulture);
            }
        }
        internal static string IDS_ERROR_PAY_TOTAL
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_PAY_TOTAL", resourceCulture);
            }
        }
        internal static string IDS_ERROR_PLU_OF
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_PLU_OF", resourceCulture);
            }
        }
        internal static string IDS_ERROR_PWD
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_PWD", resourceCulture);
            }
        }
        internal static string IDS_ERROR_PWD_EXISTS
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_PWD_EXISTS", resourceCulture);
            }
        }
        internal static string IDS_ERROR_SCALES_OPEN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_SCALES_OPEN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_SHIFT_OPEN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_SHIFT_OPEN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_SHIFT_TIMEOUT
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_SHIFT_TIMEOUT", resourceCulture);
            }
        }
        internal static string IDS_ERROR_SLIP_PRINTER_OPEN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_SLIP_PRINTER_OPEN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_TO_CLAIM
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_TO_CLAIM", resourceCulture);
            }
        }
        internal static string IDS_ERROR_TRANSACTION_RUN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_TRANSACTION_RUN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_TYPE
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_TYPE", resourceCulture);
            }
        }
        internal static string IDS_ERROR_UNKNOWN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_UNKNOWN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_USER
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_USER", resourceCulture);
            }
        }
        internal static string IDS_ERROR_VALUE
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_VALUE", resourceCulture);
            }
        }
        internal static string IDS_ERROR_VOID_DOC
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_VOID_DOC", resourceCulture);
            }
        }
        internal static string IDS_ERROR_WRONG_EKLZ
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_WRONG_EKLZ", resourceCulture);
            }
        }
        internal static string IDS_ERROR_WRONG_FN
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_WRONG_FN", resourceCulture);
            }
        }
        internal static string IDS_ERROR_WRONG_NUMBER
        {
            get
            {
                return ResourceManager.GetString("IDS_ERROR_WRONG_NUMBER", resourceCulture);
            }
        }
        internal static string IDS_INVALID_CTO_PASSWORD
        {
            get
            {
                return ResourceManager.GetString("IDS_INVALID_CTO_PASSWORD", resourceCulture);
            }
        }
        internal static string IDS_INVALID_PASSWORD
        {
            get
            {
                return ResourceManager.GetString("IDS_INVALID_PASSWORD", resourceCulture);
            }
        }
        internal static string IDS_INVALID_USER_PASSWORD
        {
            get
            {
                return ResourceManager.GetString("IDS_INVALID_USER_PASSWORD", resourceCulture);
            }
        }
        internal static string IDS_KEY_0
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_0", resourceCulture);
            }
        }
        internal static string IDS_KEY_00
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_00", resourceCulture);
            }
        }
        internal static string IDS_KEY_1
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_1", resourceCulture);
            }
        }
        internal static string IDS_KEY_1_17
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_1_17", resourceCulture);
            }
        }
        internal static string IDS_KEY_2
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_2", resourceCulture);
            }
        }
        internal static string IDS_KEY_2_18
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_2_18", resourceCulture);
            }
        }
        internal static string IDS_KEY_3
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_3", resourceCulture);
            }
        }
        internal static string IDS_KEY_3_19
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_3_19", resourceCulture);
            }
        }
        internal static string IDS_KEY_4
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_4", resourceCulture);
            }
        }
        internal static string IDS_KEY_4_20
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_4_20", resourceCulture);
            }
        }
        internal static string IDS_KEY_5
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_5", resourceCulture);
            }
        }
        internal static string IDS_KEY_5_21
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_5_21", resourceCulture);
            }
        }
        internal static string IDS_KEY_6
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_6", resourceCulture);
            }
        }
        internal static string IDS_KEY_6_22
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_6_22", resourceCulture);
            }
        }
        internal static string IDS_KEY_7
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_7", resourceCulture);
            }
        }
        internal static string IDS_KEY_7_23
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_7_23", resourceCulture);
            }
        }
        internal static string IDS_KEY_8
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_8", resourceCulture);
            }
        }
        internal static string IDS_KEY_8_24
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_8_24", resourceCulture);
            }
        }
        internal static string IDS_KEY_9
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_9", resourceCulture);
            }
        }
        internal static string IDS_KEY_CHECK
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_CHECK", resourceCulture);
            }
        }
        internal static string IDS_KEY_CLEAR
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_CLEAR", resourceCulture);
            }
        }
        internal static string IDS_KEY_CREDIT
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_CREDIT", resourceCulture);
            }
        }
        internal static string IDS_KEY_DOT
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_DOT", resourceCulture);
            }
        }
        internal static string IDS_KEY_ERROR
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_ERROR", resourceCulture);
            }
        }
        internal static string IDS_KEY_F0
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_F0", resourceCulture);
            }
        }
        internal static string IDS_KEY_F1
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_F1", resourceCulture);
            }
        }
        internal static string IDS_KEY_F2
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_F2", resourceCulture);
            }
        }
        internal static string IDS_KEY_F3
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_F3", resourceCulture);
            }
        }
        internal static string IDS_KEY_F4
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_F4", resourceCulture);
            }
        }
        internal static string IDS_KEY_FEED
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_FEED", resourceCulture);
            }
        }
        internal static string IDS_KEY_MINUS_PROC
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_MINUS_PROC", resourceCulture);
            }
        }
        internal static string IDS_KEY_PASS
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_PASS", resourceCulture);
            }
        }
        internal static string IDS_KEY_PLU
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_PLU", resourceCulture);
            }
        }
        internal static string IDS_KEY_PLUS_PROC
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_PLUS_PROC", resourceCulture);
            }
        }
        internal static string IDS_KEY_RET
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_RET", resourceCulture);
            }
        }
        internal static string IDS_KEY_STORNO
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_STORNO", resourceCulture);
            }
        }
        internal static string IDS_KEY_STORNO_ALL
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_STORNO_ALL", resourceCulture);
            }
        }
        internal static string IDS_KEY_SUB_TOTAL
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_SUB_TOTAL", resourceCulture);
            }
        }
        internal static string IDS_KEY_TOTAL
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_TOTAL", resourceCulture);
            }
        }
        internal static string IDS_KEY_X
        {
            get
            {
                return ResourceManager.GetString("IDS_KEY_X", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_BCK
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_BCK", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_BUY
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_BUY", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_CPY
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_CPY", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_DCL
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_DCL", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_DPN
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_DPN", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_DPT
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_DPT", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_DSC
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_DSC", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_DSC_INM
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_DSC_INM", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_DSC_OUT
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_DSC_OUT", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_ENT
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_ENT", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_FF
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_FF", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_INM
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_INM", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_OUT
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_OUT", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_PAY
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_PAY", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_PLU
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_PLU", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_PSW
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_PSW", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_STA
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_STA", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_STL
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_STL", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_STR
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_STR", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_TMR
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_TMR", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_TTL
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_TTL", resourceCulture);
            }
        }
        internal static string IDS_KKM_F_X
        {
            get
            {
                return ResourceManager.GetString("IDS_KKM_F_X", resourceCulture);
            }
        }
        internal static string IDS_NO
        {
            get
            {
                return ResourceManager.GetString("IDS_NO", resourceCulture);
            }
        }
        internal static string IDS_OPT_ADJ_TYPE_AMOUNT
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_ADJ_TYPE_AMOUNT", resourceCulture);
            }
        }
        internal static string IDS_OPT_ADJ_TYPE_AUTH
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_ADJ_TYPE_AUTH", resourceCulture);
            }
        }
        internal static string IDS_OPT_ADJ_TYPE_DISCOUNT
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_ADJ_TYPE_DISCOUNT", resourceCulture);
            }
        }
        internal static string IDS_OPT_ADJ_TYPE_FIXED
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_ADJ_TYPE_FIXED", resourceCulture);
            }
        }
        internal static string IDS_OPT_ADJ_TYPE_MARKUP
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_ADJ_TYPE_MARKUP", resourceCulture);
            }
        }
        internal static string IDS_OPT_ADJ_TYPE_PERCENT
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_ADJ_TYPE_PERCENT", resourceCulture);
            }
        }
        internal static string IDS_OPT_UART_DEVICE_DCONNECT
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_UART_DEVICE_DCONNECT", resourceCulture);
            }
        }
        internal static string IDS_OPT_UART_DEVICE_SCALES
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_UART_DEVICE_SCALES", resourceCulture);
            }
        }
        internal static string IDS_OPT_UART_DEVICE_SCANER
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_UART_DEVICE_SCANER", resourceCulture);
            }
        }
        internal static string IDS_OPT_UART_PARITY_DISABLED
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_UART_PARITY_DISABLED", resourceCulture);
            }
        }
        internal static string IDS_OPT_UART_TYPE_PARITY_EVEN
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_UART_TYPE_PARITY_EVEN", resourceCulture);
            }
        }
        internal static string IDS_OPT_UART_TYPE_PARITY_ODD
        {
            get
            {
                return ResourceManager.GetString("IDS_OPT_UART_TYPE_PARITY_ODD", resourceCulture);
            }
        }
        internal static string IDS_WorkerAlreadyRunning
        {
            get
            {
                return ResourceManager.GetString("IDS_WorkerAlreadyRunning", resourceCulture);
            }
        }
        internal static string IDS_WorkerDoesntReportProgress
        {
            get
            {
                return ResourceManager.GetString("IDS_WorkerDoesntReportProgress", resourceCulture);
            }
        }
        internal static string IDS_WorkerDoesntSupportCancellation
        {
            get
            {
                return ResourceManager.GetString("IDS_WorkerDoesntSupportCancellation", resourceCulture);
            }
        }
        internal static string IDS_YES
        {
            get
            {
                return ResourceManager.GetString("IDS_YES", resourceCulture);
            }
        }
    }
}
