/*
 * Defines the numeric error codes for the FeliCa layer as an enumeration backed by uint, with
 * members running one after another from 1000. Only the first member has an explicit value, and
 * each later one takes the previous value plus one, so a member's code depends on where it sits in
 * the list. The no-error case is 1000 rather than zero, so a field of this type left at its
 * default of 0 matches no member at all.
 */
namespace Felica {
    /// <summary>
    /// Felicaエラーの種類
    /// </summary>
    public enum EnumrationFeliCaErrorType: uint {
        /// <summary>
        /// This explicit 1000 is the base of every code below. Changing it shifts all 70 values
        /// together, and success is not zero, so test for it by name and not with a check against
        /// 0.
        /// </summary>
        FELICA_ERROR_NOT_OCCURRED = 1000,                           /* 1000: エラーは発生していない */
        /// <summary>
        /// This member has no value of its own, so it gets 1000 + 1 = 1001. Casting a raw number
        /// such as 1040 to this type gives FELICA_READ_BLOCK_ERROR, while a number outside 1000 to
        /// 1069 still casts but names no member.
        /// </summary>
        FELICA_UNKNOWN_ERROR,                                       /* 1001: 原因不明のエラー */
        FELICA_ILLEGAL_ARGUMENT,                                    /* 1002: 不正な引数 */
        FELICA_MEMORY_ALLOCATION_ERROR,                             /* 1003: メモリ確保エラー */
        FELICA_THREAD_CREATION_ERROR,                               /* 1004: スレッド作成エラー */
        FELICA_LIBRARY_NOT_INITIALIZED,                             /* 1005: ライブラリが初期化されていない */
        FELICA_LIBRARY_ALREADY_INITIALIZED,                         /* 1006: ライブラリが初期化済である */
        /// <summary>
        /// Files, directories and communication ports each have the same run of five codes in the
        /// same order: invalid name, not found, open error, not opened and already opened.
        /// </summary>
        FELICA_INVALID_FILE_NAME,                                   /* 1007: ファイル名が無効 */
        FELICA_FILE_NOT_FOUND,                                      /* 1008: ファイルが見つからない */
        FELICA_FILE_OPEN_ERROR,                                     /* 1009: ファイルオープンエラー */
        FELICA_FILE_NOT_OPENED,                                     /* 1010: ファイルをオープンしていない */
        FELICA_FILE_ALREADY_OPENED,                                 /* 1011: ファイルをオープンしている */
        FELICA_INVALID_DIRECTORY_NAME,                              /* 1012: ディレクトリ名が無効 */
        FELICA_DIRECTORY_NOT_FOUND,                                 /* 1013: ディレクトリが見つからない */
        FELICA_DIRECTORY_OPEN_ERROR,                                /* 1014: ディレクトリオープンエラー */
        FELICA_DIRECTORY_NOT_OPENED,                                /* 1015: ディレクトリをオープンしていない */
        FELICA_DIRECTORY_ALREADY_OPENED,                            /* 1016: ディレクトリをオープンしている */
        FELICA_INVALID_COMMUNICATIONS_PORT_NAME,                    /* 1017: 通信ポート名が無効 */
        FELICA_COMMUNICATIONS_PORT_NOT_FOUND,                       /* 1018: 通信ポートが見つからない */
        FELICA_COMMUNICATIONS_PORT_OPEN_ERROR,                      /* 1019: 通信ポートオープンエラー */
        FELICA_COMMUNICATIONS_PORT_NOT_OPENED,                      /* 1020: 通信ポートをオープンしていない */
        FELICA_COMMUNICATIONS_PORT_ALREADY_OPENED,                  /* 1021: 通信ポートをオープンしている */
        /// <summary>
        /// These three codes report a rejected setting value rather than a failed device operation.
        /// </summary>
        FELICA_INVALID_TIME_OUT,                                    /* 1022: タイムアウトが無効 */
        FELICA_INVALID_BAUD_RATE,                                   /* 1023: ボーレートが無効 */
        FELICA_INVALID_RETRY_COUNT,                                 /* 1024: 再実行回数が無効 */
        FELICA_READER_WRITER_CONTROL_LIBRARY_NOT_FOUND,             /* 1025: リーダ／ライタ制御ライブラリが見つからない */
        FELICA_READER_WRITER_CONTROL_LIBRARY_LOAD_ERROR,            /* 1026: リーダ／ライタ制御ライブラリの読み込みエラー */
        FELICA_READER_WRITER_OPEN_ERROR,                            /* 1027: リーダ／ライタオープンエラー */
        /// <summary>
        /// The comment below runs over two source lines, but it does not affect the count, so the
        /// next member is still 1029.
        /// </summary>
        FELICA_READER_WRITER_OPEN_AUTO_ERROR,                       /* 1028: (リーダ／ライタ種類と通信ポート名を指定しないときの)
                                               　　　　　　　　　　　　　　　 リーダ／ライタオープンエラー */
        FELICA_READER_WRITER_NOT_OPENED,                            /* 1029: リーダ／ライタをオープンしていない */
        FELICA_READER_WRITER_ALREADY_OPENED,                        /* 1030: リーダ／ライタをオープンしている */
        FELICA_READER_WRITER_RECONNECT_ERROR,                       /* 1031: リーダ／ライタの再接続エラー */
        /// <summary>
        /// Card-found and card-lost registration failures sit next to each other as 1032 and 1033.
        /// </summary>
        FELICA_MESSAGE_OF_CARD_FIND_REGISTRATION_ERROR,             /* 1032: カード発見のメッセージの登録エラー */
        FELICA_MESSAGE_OF_CARD_LOSS_REGISTRATION_ERROR,             /* 1033: カード消失のメッセージの登録エラー */
        FELICA_CALL_BACK_PARAMETERS_NOT_SETTED,                     /* 1034: コールバック用のパラメタが未設定 */
        FELICA_SUCCESSIVE_POLLING_FOR_CALL_BACK_NOT_STARTED,        /* 1035: 連続ポーリング監視を行っていない */
        /// <summary>
        /// The codes from here through 1045 follow the order of card operations: polling, request,
        /// authentication, block reads and writes, then key handling.
        /// </summary>
        FELICA_POLLING_ERROR,                                       /* 1036: ポーリングエラー */
        FELICA_REQUEST_RESPONSE_ERROR,                              /* 1037: リクエストレスポンスエラー */
        FELICA_REQUEST_SERVICE_ERROR,                               /* 1038: リクエストサービスエラー */
        FELICA_MUTUAL_AUTHENTICATION_ERROR,                         /* 1039: 相互認証エラー */
        FELICA_READ_BLOCK_ERROR,                                    /* 1040: ブロック読み込みエラー */
        FELICA_WRITE_BLOCK_ERROR,                                   /* 1041: ブロック書き込みエラー */
        FELICA_READ_BLOCK_WITHOUT_ENCRYPTION_ERROR,                 /* 1042: 暗号化なしでのブロック読み込みエラー */
        FELICA_WRITE_BLOCK_WIHTOUT_ENCRYPTION_ERROR,                /* 1043: 暗号化なしでのブロック書き込みエラー */
        FELICA_DUMB_ERROR,                                          /* 1044: ダンプエラー */
        FELICA_MAKE_ACCESS_KEYS_ERROR,                              /* 1045: アクセスキーのつくるエラー */
        /// <summary>
        /// Codes 1046 to 1048 cover looking up card information by index.
        /// </summary>
        FELICA_CARD_INFORMATION_NOT_FOUND,                          /* 1046: カード情報が見つからない */
        FELICA_CARD_INFORMATION_ACCESS_ERROR,                       /* 1047: カード情報へのアクセスエラー */
        FELICA_INVALID_CARD_INDEX,                                  /* 1048: カードインデックスが無効 */
        /// <summary>
        /// This code is for a mismatch between the IDm of the card being handled and the one
        /// expected.
        /// </summary>
        FELICA_CARD_IDM_UNMATCHED,                                  /* 1049: 処理対象カードのIDm不一致 */
        FELICA_MUTUAL_AUTHENTICATION_NOT_DONE,                      /* 1050: 相互認証未実行 */
        FELICA_ILLEGAL_SERVICE_SETTED,                              /* 1051: サービスの指定不正 */
        FELICA_BLOCK_LIST_GENERATION_ERROR,                         /* 1052: ブロックリストの作成エラー */
        FELICA_ACCESS_LIBRARY_FUNCTION_ERROR,                       /* 1053: FeliCaライブラリの関数へのアクセスエラー */
        FELICA_EXCHANGE_KEY_ERROR,                                  /* 1054: 鍵交換エラー */
        /// <summary>
        /// The matching not-started code for the same polling watch is 1035, well apart from this
        /// one, so the two polling-state codes cannot be tested as one contiguous range.
        /// </summary>
        FELICA_SUCCESSIVE_POLLING_FOR_CALL_BACK_ALREADY_STARTED,    /* 1055: 連続ポーリング監視を行っている */
        FELICA_MESSAGE_OF_READER_WRITER_CONNECT_REGISTRATION_ERROR, /* 1056: (リーダ／ライタ挿し直し検出を行うために)リーダ／ライタ認識のメッセージの登録エラー */
        FELICA_MESSAGE_OF_READER_WRITER_PULLOUT_REGISTRATION_ERROR, /* 1057: (リーダ／ライタ挿し直し検出を行うために)リーダ／ライタ消失のメッセージの登録エラー */
        /// <summary>
        /// Unlike the polling pair, the not-started and already-started codes for the reader/writer
        /// replug watch are next to each other, at 1058 and 1059.
        /// </summary>
        FELICA_PLUG_AND_PLAY_WATCH_FOR_CALL_BACK_NOT_STARTED,       /* 1058: リーダ／ライタ挿し直し検出を実行していない */
        FELICA_PLUG_AND_PLAY_WATCH_FOR_CALL_BACK_ALREADY_STARTED,   /* 1059: リーダ／ライタ挿し直し検出を実行している */
        /// <summary>
        /// The name is used as it stands; its value is 1060.
        /// </summary>
        FELICA_API_NOT_IMPLEMENTED_FOR_THIS_PLATHOME,               /* 1060: プラットフォームに対しAPIが実装されていない */
        FELICA_REQUEST_SYSTEM_CODE_ERROR,                           /* 1061: リクエストシステムコードエラー */
        FELICA_SEARCH_SERVICE_CODE_ERROR,                           /* 1062: サーチサービスコードエラー */
        FELICA_APPEND_KEY_LIST_TO_ACCESS_KEYS_ERROR,                /* 1063: 鍵リストのアクセスキーへの追加エラー */
        /// <summary>
        /// Codes 1064 to 1068 cover shared-open and transaction-lock settings on the communications
        /// port.
        /// </summary>
        FELICA_SET_SHARED_OPEN_MODE_ERROR,                          /* 1064: 通信ポートの共有オープンモードの設定エラー */
        FELICA_TRANSACTION_LOCK_ERROR,                              /* 1065: トランザクションロックエラー */
        FELICA_TRANSACTION_UNLOCK_ERROR,                            /* 1066: トランザクションアンロックエラー */
        FELICA_SET_LOCK_TIMEOUT_ERROR,                              /* 1067: ロックタイムアウトの設定エラー */
        FELICA_GET_LOCK_TIMEOUT_ERROR,                              /* 1068: ロックタイムアウトの取得エラー */
        /// <summary>
        /// This last member is 1069. A member added after it gets 1070 and leaves existing codes
        /// alone, whereas inserting one higher up renumbers every member below it.
        /// </summary>
        FELICA_GET_DEVICE_INFO_FAILED, /* 1069: デバイス情報の取得に失敗しました */
    }
}
