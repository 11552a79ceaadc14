' Translates interface text when it is shown: callers pass a Spanish source phrase or a symbolic
' key to Tr or TrEn, which look it up in a dictionary of seven-language rows. Iniciar has to run
' first at start-up to set Codigo from the saved setting, then the Windows UI language, then
' English; Guardar only stores a new choice for the next Iniciar. The dictionary is built lazily
' on the first lookup: Cargar creates it and the nine Cargar sections fill it, one row per call to
' A. A missing row, an empty cell or an unknown language code falls back through English, the
' Spanish column and the key itself, so a lookup with a non-empty key never returns an empty
' string. Orden fixes which array position holds which language, so Orden, Disponibles, A's
' parameter list and every row must change together.
Namespace FT8Win
''' <summary>
''' Idioma de la interfaz de Pakö.
''' El texto que el programador escribe en el código (en español, idioma fuente)
''' se traduce al momento de mostrarse, buscando la traducción en una tabla.
''' Si una frase no tiene traducción, o no hay traducción al idioma actual,
''' se muestra en español: el programa nunca queda en blanco.
''' </summary>
Public Module Idioma

    ''' <summary> Idiomas disponibles: código y nombre (en su propio idioma), en el orden del menú. </summary>
    Public ReadOnly Disponibles As New List(Of KeyValuePair(Of String, String)) From {
        New KeyValuePair(Of String, String)("es", "Español"),
        New KeyValuePair(Of String, String)("en", "English"),
        New KeyValuePair(Of String, String)("de", "Deutsch"),
        New KeyValuePair(Of String, String)("pt", "Português"),
        New KeyValuePair(Of String, String)("ru", "Русский"),
        New KeyValuePair(Of String, String)("zh", "中文"),
        New KeyValuePair(Of String, String)("ja", "日本語")
    }

    ''' <summary> Orden de las traducciones en las filas de la tabla. </summary>
    Private ReadOnly Orden() As String = {"es", "en", "de", "pt", "ru", "zh", "ja"}

    ''' <summary> Código del idioma en uso. Se lee y se fija en Configurar. </summary>
    Public Property Codigo As String = "es"

    ''' <summary>
    ''' Maps a key to its seven cells in Orden's column order: index 0 Spanish, 1 English, 2 German,
    ''' 3 Portuguese, 4 Russian, 5 Chinese, 6 Japanese. It stays Nothing until the first Buscar
    ''' calls Cargar. The Ordinal comparer makes matching exact, with case, accents and spacing all
    ''' counting, so "Ninguno" and "ninguno" are separate rows, and a caller passing "Mi estación"
    ''' would not find the row keyed "Mi estacion".
    ''' </summary>
    Private tabla As Dictionary(Of String, String())

    ''' <summary>
    ''' Fija el idioma al arrancar, antes de crear las ventanas: primero lo guardado,
    ''' si no, el idioma de Windows, si no, inglés. Así la interfaz nace ya traducida.
    ''' </summary>
    Public Sub Iniciar()
        Dim guardado As String = ""
        Try
            ' GetSetting reads the per-user Visual Basic program-settings area of the registry
            ' under "Seldetec", section "Opciones", key "Idioma". If the key is missing it returns the
            ' default "", and any exception also leaves "", so both cases fall through to the
            ' Windows language.
            guardado = GetSetting("Seldetec", "Opciones", "Idioma", "")
        Catch
        End Try
        ' Only an empty result reaches the Windows language. A saved value that is non-empty but
        ' not one of the seven codes, for example "fr", skips this step and becomes "en" below,
        ' even on a German Windows.
        If guardado = "" Then
            ' TwoLetterISOLanguageName drops the region, so "pt-BR" and "pt-PT" both give "pt" and
            ' "de-AT" gives "de"; the invariant culture gives "iv", which is not in Orden and so
            ' ends up as English. Lowercasing with the invariant culture keeps the comparison with
            ' Orden independent of the current locale.
            guardado = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLowerInvariant()
        End If
        ' Array.IndexOf uses ordinary case-sensitive string equality, so the check accepts exactly
        ' the seven lowercase codes in Orden. Anything else, such as "it" or an uppercase "ES" in
        ' the stored setting, is replaced by "en": unsupported languages get English, not the
        ' Spanish source text.
        If Array.IndexOf(Orden, guardado) < 0 Then guardado = "en"
        ' Within this module Codigo is assigned only here. Tr reads it on every call instead of
        ' caching it, so text fetched after a later change of Codigo follows the new value while
        ' text already placed on screen keeps the old language. The table itself is not loaded
        ' yet; the first Tr or TrEn does that.
        Codigo = guardado
    End Sub

    ''' <summary> Guarda el idioma elegido en Configurar. </summary>
    Public Sub Guardar(c As String)
        ' Writes to the same application, section and key that Iniciar reads, but leaves Codigo
        ' unchanged, so the stored choice only takes effect when Iniciar runs again. The value is
        ' not checked here; a code outside Orden would be turned into "en" by Iniciar at the next
        ' start.
        Try
            ' Any exception from SaveSetting is swallowed by the empty Catch, so a failed write
            ' gives the caller no sign at all.
            SaveSetting("Seldetec", "Opciones", "Idioma", c)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Devuelve la frase del idioma actual. Si la frase no está en la tabla, la
    ''' devuelve tal cual (en español). Acepta argumentos con <see cref="String.Format"/>.
    ''' </summary>
    Public Function Tr(clave As String, ParamArray args() As Object) As String
        ' Codigo is read here on each call, so the result follows its current value. Buscar
        ' returns the key itself when there is no row, so a phrase that was never added to the
        ' table is shown unchanged in every language.
        Dim s As String = Buscar(Codigo, clave)
        ' Formatting runs only when at least one argument is given. Without arguments the
        ' placeholders stay visible: Tr("Prueba de PTT terminada (maximo {0} s)") returns "PTT
        ' test finished (maximum {0} s)" when Codigo is "en".
        If args IsNot Nothing AndAlso args.Length > 0 Then
            ' String.Format throws FormatException when the text names an index with no matching
            ' argument or has an unmatched brace; the empty Catch then keeps s as the translated
            ' but unformatted text. For example, Tr("El mensaje '{0}' no es valido para FT8
            ' (codigo {1}).", "X") with Codigo "en" returns "The message '{0}' is not valid for
            ' FT8 (code {1})." with both placeholders still in it.
            Try
                ' Numbers and dates are formatted with the thread's current culture, not with
                ' Codigo, and this module does not change that culture: with Codigo "en" under
                ' Spanish regional settings, "{0:F1}" of 0.26 shows "0,3". Arguments bind by
                ' index, so a translation may reorder them: the Chinese CONFIRMAR_LOG_COMPLETO
                ' text puts {1} before {0} and still receives the same two values.
                s = String.Format(s, args)
            Catch
            End Try
        End If
        ' The result is Nothing only when clave was Nothing; otherwise it is a table cell, the
        ' key, or that text after formatting.
        Return s
    End Function

    ''' <summary> Lo mismo que <see cref="Tr"/>, traducido a un idioma dado en lugar del actual. </summary>
    Public Function TrEn(c As String, clave As String) As String
        ' Unlike Tr, this ignores Codigo and never formats, so any {0} in the result is returned
        ' as written for the caller to fill. A code outside Orden, Nothing included, gets English
        ' through Buscar. Example: TrEn("de", "Cancelar") returns "Abbrechen" whatever Codigo is.
        Return Buscar(c, clave)
    End Function

    ''' <summary>
    ''' Resolves one cell with a three-step fallback: the requested language's column, then the
    ''' Spanish column, then the key. Trace for the row "Aceptar": with c "en" the cell "OK" is
    ''' returned; with c "es" the Spanish cell is empty, so the key "Aceptar" comes back; with c
    ''' "it" the code is unknown and the English "OK" is used. A key with no row, such as "Hola",
    ''' comes back as "Hola" for any c.
    ''' </summary>
    Private Function Buscar(c As String, clave As String) As String
        ' The first lookup from either Tr or TrEn builds the whole table in one go through Cargar,
        ' and later calls reuse it. Nothing in this module sets tabla back to Nothing, so Cargar
        ' runs once per process.
        If tabla Is Nothing Then Cargar()
        ' TryGetValue fills fila through its ByRef argument; the Nothing start value only lasts
        ' until that call.
        Dim fila() As String = Nothing
        ' The Nothing test comes first because Dictionary.TryGetValue throws ArgumentNullException
        ' for a null key; a Nothing clave instead skips to the final Return and yields Nothing.
        If clave IsNot Nothing AndAlso tabla.TryGetValue(clave, fila) Then
            ' The position of c in Orden is the column number in the row, e.g. "ru" gives 4. The
            ' match is exact and case-sensitive, so "RU" counts as unknown.
            Dim i As Integer = Array.IndexOf(Orden, c)
            If i < 0 Then i = 1 ' idioma desconocido: inglés
            ' Every row is built by A with exactly seven cells, and i is either a position in the
            ' seven-item Orden or 1, so the index is always in range.
            Dim t As String = fila(i)
            ' An empty cell in the chosen language falls back to column 0, so a row may leave a
            ' language blank and still show Spanish rather than nothing. The fallback is to
            ' Spanish, not to English, even for German or Japanese.
            If String.IsNullOrEmpty(t) Then t = fila(0)
            ' Column 0 is empty in rows whose key is already correct Spanish, so the key is the
            ' Spanish text there: "Banda" has an empty Spanish cell and shows "Banda". Symbolic
            ' keys such as "ACERCA_TEXTO" must keep a non-empty Spanish cell, or Spanish users
            ' would see the raw key.
            If String.IsNullOrEmpty(t) Then t = clave
            Return t
        End If
        ' A symbolic key without a row, for example a misspelt "NOTA_CATT", would reach the user
        ' as that key text.
        Return clave ' frase no traducida: se muestra en español (idioma fuente)
    End Function

    ''' <summary>
    ''' Adds one row; the seven text parameters follow Orden, so in every call the second argument
    ''' is the Spanish cell and the third the English cell. Because all parameters are strings,
    ''' reordering them here would shift every language silently without a compile error.
    ''' </summary>
    Private Sub A(clave As String, es As String, en As String, de As String, pt As String,
                  ru As String, zh As String, ja As String)
        ' The indexer assignment replaces any row already stored under the same key instead of
        ' throwing ArgumentException as Add would; with a duplicate key the row loaded last wins,
        ' which is where the order of the Cargar sections matters. Empty strings are stored as
        ' given and only resolved later by Buscar.
        tabla(clave) = New String() {es, en, de, pt, ru, zh, ja}
    End Sub

    ''' <summary>
    ''' Builds the table from scratch; within this module it is called only from Buscar, while tabla
    ''' is still Nothing.
    ''' </summary>
    Private Sub Cargar()
        ' tabla is assigned before the sections run because A writes straight into it; a call to A
        ' before this line would fail on a Nothing dictionary.
        tabla = New Dictionary(Of String, String())(StringComparer.Ordinal)
        ' The sections run in this fixed order. Lookups do not depend on it except for a key added
        ' in two sections, where the later section's row replaces the earlier one.
        Cargar1()
        Cargar2()
        Cargar3()
        Cargar4()
        ' Cargar5 and Cargar6 hold only a few rows each; how rows are split among sections has no
        ' effect on lookups.
        Cargar5()
        Cargar6()
        Cargar7()
        Cargar8()
        ' Cargar9 runs last, so a row there would override an equal key from any earlier section.
        Cargar9()
    End Sub

    ''' <summary>
    ''' The order of calls inside a section makes no difference to lookups; only the exact key text
    ''' and the cell order count.
    ''' </summary>
    Private Sub Cargar1()
        ' The key is written without accents and the Spanish cell with them: callers must pass
        ' "(mouse encima = explicacion)" exactly, and Spanish users see "explicación". The Chinese
        ' and Japanese cells use full-width parentheses, which are ordinary characters to the
        ' lookup.
        A("(mouse encima = explicacion)", "(mouse encima = explicación)", "(hover = explanation)", "(Maus darüber = Erklärung)", "(mouse em cima = explicação)", "(наведите мышь = пояснение)", "（鼠标悬停 = 说明）", "（マウスを重ねる = 説明）")
        ' Symbolic key: the Spanish text lives only in the first cell. Every {0} in the text is
        ' the same placeholder, so Tr("ACERCA_TEXTO", x) puts x in each place it appears. The line
        ' breaks inside these multi-line literals are part of the strings, and TrEn would return
        ' the text with {0} unfilled.
        A("ACERCA_TEXTO",
"Programa FT8 / FT4 / JTTY para radioafición.
«Pakö» significa «comunicar» en idioma bribri.

Programa escrito por {0}, Costa Rica.
Copyright (C) 2026 {0}

SOFTWARE LIBRE bajo la Licencia Pública General de GNU,
versión 3 (GPL v3). Puedes usarlo, copiarlo, modificarlo y
redistribuirlo bajo los términos de esa licencia.
El texto completo y el código fuente: ver licencia.txt.

Se entrega tal cual, SIN NINGUNA GARANTÍA.

Usa ft8_lib de Kārlis Goba (MIT), NAudio de Mark Heath (MIT),
el modo JTTY de WSJT-X (GPL v3) y Hamlib (LGPL).

73 de {0}",
"FT8 / FT4 / JTTY software for amateur radio.
«Pakö» means «to communicate» in the Bribri language.

Written by {0}, Costa Rica.
Copyright (C) 2026 {0}

FREE SOFTWARE under the GNU General Public License,
version 3 (GPL v3). You may use, copy, modify and
redistribute it under the terms of that license.
Full text and source code: see licencia.txt.

Provided as is, WITHOUT ANY WARRANTY.

Uses ft8_lib by Kārlis Goba (MIT), NAudio by Mark Heath (MIT),
the JTTY mode from WSJT-X (GPL v3) and Hamlib (LGPL).

73 de {0}",
"FT8 / FT4 / JTTY-Programm für den Amateurfunk.
«Pakö» bedeutet «kommunizieren» in der Bribri-Sprache.

Geschrieben von {0}, Costa Rica.
Copyright (C) 2026 {0}

FREIE SOFTWARE unter der GNU General Public License,
Version 3 (GPL v3). Du darfst sie unter den Bedingungen dieser
Lizenz benutzen, kopieren, ändern und weitergeben.
Volltext und Quellcode: siehe licencia.txt.

Bereitgestellt wie besehen, OHNE JEDE GEWÄHRLEISTUNG.

Verwendet ft8_lib von Kārlis Goba (MIT), NAudio von Mark Heath (MIT),
den JTTY-Modus aus WSJT-X (GPL v3) und Hamlib (LGPL).

73 de {0}",
"Programa FT8 / FT4 / JTTY para radioamadorismo.
«Pakö» significa «comunicar» na língua bribri.

Programa escrito por {0}, Costa Rica.
Copyright (C) 2026 {0}

SOFTWARE LIVRE sob a Licença Pública Geral GNU,
versão 3 (GPL v3). Você pode usar, copiar, modificar e
redistribuir nos termos dessa licença.
Texto completo e código-fonte: veja licencia.txt.

Fornecido como está, SEM NENHUMA GARANTIA.

Usa ft8_lib de Kārlis Goba (MIT), NAudio de Mark Heath (MIT),
o modo JTTY do WSJT-X (GPL v3) e Hamlib (LGPL).

73 de {0}",
"Программа FT8 / FT4 / JTTY для радиолюбителей.
«Pakö» означает «общаться» на языке брибри.

Автор программы: {0}, Коста-Рика.
Copyright (C) 2026 {0}

СВОБОДНОЕ ПО под лицензией GNU General Public License,
версия 3 (GPL v3). Программу можно использовать, копировать,
изменять и распространять на условиях этой лицензии.
Полный текст и исходный код: см. licencia.txt.

Предоставляется как есть, БЕЗ КАКИХ-ЛИБО ГАРАНТИЙ.

Использует ft8_lib Карлиса Гобы (MIT), NAudio Марка Хита (MIT),
режим JTTY из WSJT-X (GPL v3) и Hamlib (LGPL).

73 de {0}",
"业余无线电 FT8 / FT4 / JTTY 软件。
«Pakö» 在布里布里语中意为「通信」。

作者：{0}，哥斯达黎加。
Copyright (C) 2026 {0}

本程序是自由软件，采用 GNU 通用公共许可证
第 3 版（GPL v3）。你可以按该许可证的条款
使用、复制、修改和再分发。
许可证全文和源代码：见 licencia.txt。

按原样提供，不提供任何担保。

使用 Kārlis Goba 的 ft8_lib（MIT）、Mark Heath 的 NAudio（MIT）、
WSJT-X 的 JTTY 模式（GPL v3）和 Hamlib（LGPL）。

73 de {0}",
"アマチュア無線用 FT8 / FT4 / JTTY ソフトウェア。
«Pakö» はブリブリ語で「通信する」という意味です。

作者：{0}（コスタリカ）
Copyright (C) 2026 {0}

本ソフトは GNU 一般公衆利用許諾書バージョン 3（GPL v3）の
下で配布されるフリーソフトウェアです。同ライセンスの条件に
従って使用・複製・改変・再配布できます。
全文とソースコード：licencia.txt を参照。

現状のまま提供され、いかなる保証もありません。

Kārlis Goba の ft8_lib（MIT）、Mark Heath の NAudio（MIT）、
WSJT-X の JTTY モード（GPL v3）、Hamlib（LGPL）を使用。

73 de {0}")
        ' Empty Spanish cell: Spanish users see the key "ACTIVO: clic para soltar" itself, through
        ' the column-0 fallback in Buscar.
        A("ACTIVO: clic para soltar", "", "ACTIVE: click to release", "AKTIV: klicken zum Loslassen", "ATIVO: clique para soltar", "АКТИВЕН: нажмите, чтобы отпустить", "已激活：点击释放", "作動中：クリックで解除")
        ' The Spanish cell is empty, so the key is shown verbatim in Spanish, English words
        ' included.
        A("API key del logbook", "", "Logbook API key", "Logbuch-API-Schlüssel", "Chave API do logbook", "API-ключ журнала", "日志 API 密钥", "ログブック API キー")
        ' No placeholders or braces, so Tr("AYUDA_COLORES") without arguments returns the text as
        ' is; if arguments were passed anyway, String.Format would ignore the unused ones and
        ' return the same text.
        A("AYUDA_COLORES",
"Lista: rojo = dirigido a ti, verde = CQ, amarillo = tu TX.
Violeta = país nuevo, lila = país nuevo en esta banda,
celeste = grid nuevo, verde pálido = ya trabajado.
Barra verde = en tu frecuencia de RX.
Waterfall: clic izq = RX, clic der = TX, Ctrl+clic = ambos.",
"List: red = to you, green = CQ, yellow = your TX.
Violet = new country, lilac = new country on this band,
light blue = new grid, pale green = already worked.
Green bar = on your RX frequency.
Waterfall: left click = RX, right click = TX, Ctrl+click = both.",
"Liste: rot = an dich, grün = CQ, gelb = dein TX.
Violett = neues Land, lila = neues Land auf diesem Band,
hellblau = neues Grid, blassgrün = schon gearbeitet.
Grüner Balken = auf deiner RX-Frequenz.
Wasserfall: links = RX, rechts = TX, Strg+Klick = beide.",
"Lista: vermelho = para você, verde = CQ, amarelo = seu TX.
Violeta = país novo, lilás = país novo nesta banda,
azul-claro = grid novo, verde-claro = já trabalhado.
Barra verde = na sua frequência de RX.
Cascata: clique esq. = RX, dir. = TX, Ctrl+clique = ambos.",
"Список: красный = вам, зелёный = CQ, жёлтый = ваш TX.
Фиолетовый = новая страна, сиреневый = новая на диапазоне,
голубой = новый квадрат, бледно-зелёный = уже проведён.
Зелёная полоса = на вашей частоте RX.
Водопад: левый клик = RX, правый = TX, Ctrl+клик = оба.",
"列表：红色 = 发给你，绿色 = CQ，黄色 = 你的发射。
紫色 = 新国家，淡紫 = 本波段新国家，
浅蓝 = 新网格，淡绿 = 已通联。
绿条 = 在你的接收频率上。
瀑布图：左键 = 接收，右键 = 发射，Ctrl+点击 = 两者。",
"リスト：赤 = あなた宛て、緑 = CQ、黄 = あなたの送信。
紫 = 新エンティティ、薄紫 = このバンドで新、
水色 = 新グリッド、薄緑 = 交信済み。
緑のバー = あなたの受信周波数上。
ウォーターフォール：左クリック = RX、右 = TX、Ctrl = 両方。")
        ' Visual Basic reads typographic double quotes in source as string delimiters, so the
        ' Chinese cell builds them with ChrW and concatenation instead of typing them inside a
        ' literal; the Japanese cell uses corner brackets, which need no such handling. Each
        ' column still arrives in A as one string.
        A("Abandona el QSO actual, deja de transmitir y pone tu CQ en el mensaje (sin transmitir: presiona Transmitir o Llamar CQ cuando quieras).", "", "Abandons the current QSO, stops transmitting and puts your CQ in the message (without transmitting: press Transmit or Call CQ when you want).", "Bricht das aktuelle QSO ab, beendet das Senden und setzt deinen CQ in die Nachricht (ohne zu senden: Senden oder CQ rufen drücken, wenn du willst).", "Abandona o QSO atual, para de transmitir e coloca seu CQ na mensagem (sem transmitir: pressione Transmitir ou Chamar CQ quando quiser).", "Прерывает текущее QSO, останавливает передачу и ставит ваш CQ в сообщение (без передачи: нажмите «Передать» или «Позвать CQ», когда захотите).", "放弃当前通联，停止发射，并把你的 CQ 放入消息框（不发射：需要时按" & ChrW(&H201C) & "发射" & ChrW(&H201D) & "或" & ChrW(&H201C) & "呼叫 CQ" & ChrW(&H201D) & "）。", "現在の QSO を中止して送信を止め、メッセージに CQ を入れます（送信はしません。必要なときに「送信」か「CQ を出す」を押してください）。")
        A("Abrir archivo del historial", "", "Open history file", "Verlaufsdatei öffnen", "Abrir arquivo do histórico", "Открыть файл истории", "打开历史文件", "履歴ファイルを開く")
        A("Abrir carpeta del log", "", "Open log folder", "Log-Ordner öffnen", "Abrir pasta do log", "Открыть папку журнала", "打开日志文件夹", "ログフォルダーを開く")
        ' English, German, Portuguese and Japanese cells all hold "OK" separately; leaving one
        ' empty would fall back to the Spanish key "Aceptar", not to English.
        A("Aceptar", "", "OK", "OK", "OK", "ОК", "确定", "OK")
        A("Acerca de", "", "About", "Über", "Sobre", "О программе", "关于", "バージョン情報")
        ' The key is unaccented ("estacion", "llamo") while the Spanish cell has "estación" and
        ' "llamó"; any caller must use the unaccented key.
        A("Al terminar un QSO: contestar a la siguiente estacion que te llamo, o volver a llamar CQ si nadie espera.",
"Al terminar un QSO: contestar a la siguiente estación que te llamó, o volver a llamar CQ si nadie espera.",
"When a QSO ends: answer the next station that called you, or call CQ again if nobody is waiting.",
"Nach einem QSO: der nächsten Station antworten, die dich gerufen hat, oder wieder CQ rufen, wenn niemand wartet.",
"Ao terminar um QSO: responder à próxima estação que chamou você, ou voltar a chamar CQ se ninguém estiver esperando.",
"После QSO: ответить следующей вызывавшей станции или снова звать CQ, если никто не ждёт.",
"通联结束后：回复下一个呼叫你的电台；若无人等待则重新呼叫 CQ。",
"QSO 終了後：次に呼んできた局に応答し、誰も待っていなければ再び CQ を出します。")
        ' A complete sentence with no placeholders, returned unchanged by Tr.
        A("Alto: el reloj de esa estacion (o el tuyo) esta desfasado.",
"Alto: el reloj de esa estación (o el tuyo) está desfasado.",
"High: that station's clock (or yours) is off.",
"Hoch: die Uhr dieser Station (oder deine) geht falsch.",
"Alto: o relógio dessa estação (ou o seu) está defasado.",
"Велик: часы этой станции (или ваши) сбиты.",
"偏大：该电台（或你）的时钟不准。",
"大きい：その局（またはあなた）の時計がずれています。")
        ' Spanish and Portuguese share the word, yet the Portuguese cell is filled; had it been
        ' empty, Buscar would try the empty Spanish cell and then return the key "Banda", giving
        ' the same result.
        A("Banda", "", "Band", "Band", "Banda", "Диапазон", "波段", "バンド")
        A("Borrar lo seleccionado", "", "Delete selected", "Auswahl löschen", "Apagar seleção", "Удалить выделенное", "删除所选", "選択行を削除")
        A("Borrar todo", "", "Clear all", "Alles löschen", "Apagar tudo", "Очистить всё", "全部清除", "すべて消去")
        A("Buscar...", "", "Browse...", "Durchsuchen...", "Procurar...", "Обзор...", "浏览...", "参照...")
        ' With Codigo "ru", Tr("CAT desconectado: {0}", "timeout") returns "CAT отключён:
        ' timeout"; {0} receives the argument's text as passed.
        A("CAT desconectado: {0}", "", "CAT disconnected: {0}", "CAT getrennt: {0}", "CAT desconectado: {0}", "CAT отключён: {0}", "CAT 已断开：{0}", "CAT 切断：{0}")
        ' Symbolic key with two placeholders. With Codigo "zh" and arguments 12 and "X", the
        ' result begins "将向 X 发送 12 个通联记录。", showing the reordered indexes still binding to the
        ' right values. The blank line before the question is part of the text.
        A("CONFIRMAR_LOG_COMPLETO",
"Se van a enviar {0} QSOs a {1}.
Los que ya estén subidos se detectan como duplicados y no se repiten.

¿Continuar?",
"{0} QSOs will be sent to {1}.
Those already uploaded are detected as duplicates and not repeated.

Continue?",
"{0} QSOs werden an {1} gesendet.
Bereits hochgeladene werden als Duplikate erkannt und nicht wiederholt.

Fortfahren?",
"Serão enviados {0} QSOs para {1}.
Os que já foram enviados são detectados como duplicados e não se repetem.

Continuar?",
"Будет отправлено {0} QSO в {1}.
Уже загруженные распознаются как дубликаты и не повторяются.

Продолжить?",
"将向 {1} 发送 {0} 个通联记录。
已上传的会被识别为重复，不会重复上传。

继续吗？",
"{0} 件の QSO を {1} に送信します。
アップロード済みのものは重複として検出され、再送されません。

続行しますか？")
        ' This row and the next differ only in the last word; each is a separate key and must be
        ' passed in full.
        A("Cancela la transmision antes de probar el PTT.",
"Cancela la transmisión antes de probar el PTT.",
"Cancel the transmission before testing PTT.",
"Beende das Senden, bevor du PTT testest.",
"Cancele a transmissão antes de testar o PTT.",
"Отмените передачу перед проверкой PTT.",
"测试 PTT 前请先取消发射。",
"PTT テストの前に送信を中止してください。")
        A("Cancela la transmision antes de usar Tune.",
"Cancela la transmisión antes de usar Tune.",
"Cancel the transmission before using Tune.",
"Beende das Senden, bevor du Tune benutzt.",
"Cancele a transmissão antes de usar Tune.",
"Отмените передачу перед использованием Tune.",
"使用 Tune 前请先取消发射。",
"Tune を使う前に送信を中止してください。")
        ' "Cancelar TX" and "Cancelar" are distinct rows; the dictionary never matches a prefix.
        A("Cancelar TX", "", "Cancel TX", "TX abbrechen", "Cancelar TX", "Отмена TX", "取消发射", "送信中止")
        A("Cancelar", "", "Cancel", "Abbrechen", "Cancelar", "Отмена", "取消", "キャンセル")
        ' A different key from the shorter "Carpeta de Hamlib" row below; which one appears
        ' depends only on the exact string the caller passes.
        A("Carpeta de Hamlib (la que tiene rigctld.exe, normalmente 'bin')", "", "Hamlib folder (the one with rigctld.exe, usually 'bin')", "Hamlib-Ordner (der mit rigctld.exe, meist 'bin')", "Pasta do Hamlib (a que tem rigctld.exe, normalmente 'bin')", "Папка Hamlib (где rigctld.exe, обычно 'bin')", "Hamlib 文件夹（含 rigctld.exe，通常为 'bin'）", "Hamlib フォルダー（rigctld.exe がある所、通常は 'bin'）")
        A("Carpeta de Hamlib", "", "Hamlib folder", "Hamlib-Ordner", "Pasta do Hamlib", "Папка Hamlib", "Hamlib 文件夹", "Hamlib フォルダー")
        A("Cerrar", "", "Close", "Schließen", "Fechar", "Закрыть", "关闭", "閉じる")
        A("Ciclo", "", "Cycle", "Zyklus", "Ciclo", "Цикл", "周期", "サイクル")
        A("Cola: siguiente QSO con {0}", "", "Queue: next QSO with {0}", "Warteschlange: nächstes QSO mit {0}", "Fila: próximo QSO com {0}", "Очередь: следующее QSO с {0}", "队列：下一个通联 {0}", "待ち行列：次の QSO は {0}")
        ' With Codigo "en" and arguments 1520 and 87, Tr gives "Colors: 1520 QSOs in the log, 87
        ' countries worked"; a plain {0} prints an integer with no group separator.
        A("Colores: {0} QSOs en el log, {1} paises trabajados", "Colores: {0} QSOs en el log, {1} países trabajados", "Colors: {0} QSOs in the log, {1} countries worked", "Farben: {0} QSOs im Log, {1} Länder gearbeitet", "Cores: {0} QSOs no log, {1} países trabalhados", "Цвета: {0} QSO в журнале, {1} стран проведено", "颜色：日志中 {0} 个通联，已通 {1} 个国家", "色分け：ログに {0} QSO、交信済み {1} エンティティ")
        ' {0} has no format specifier, so an integer 14074000 appears as "14074000 Hz" with no
        ' separators.
        A("Conectado. Frecuencia del radio: {0} Hz", "", "Connected. Radio frequency: {0} Hz", "Verbunden. Funkgerätefrequenz: {0} Hz", "Conectado. Frequência do rádio: {0} Hz", "Подключено. Частота трансивера: {0} Гц", "已连接。电台频率：{0} Hz", "接続しました。無線機の周波数：{0} Hz")
        A("Conexion correcta.", "Conexión correcta.", "Connection OK.", "Verbindung OK.", "Conexão OK.", "Соединение успешно.", "连接成功。", "接続成功。")
        A("Configurar", "", "Settings", "Einstellungen", "Configurar", "Настройки", "设置", "設定")
        ' The key avoids the letter ñ; the Spanish cell supplies "Contraseña" for display.
        A("Contrasena", "Contraseña", "Password", "Passwort", "Senha", "Пароль", "密码", "パスワード")
        ' The key writes "Seldetec" while every display cell writes "Pakö". The calling code must keep
        ' the plain spelling for the lookup to find this row.
        A("Control de radios: Hamlib incluido con Seldetec.", "Control de radios: Hamlib incluido con Pakö.", "Radio control: Hamlib included with Pakö.", "Funkgerätesteuerung: Hamlib ist in Pakö enthalten.", "Controle de rádios: Hamlib incluído no Pakö.", "Управление трансиверами: Hamlib входит в Pakö.", "电台控制：Pakö 已内置 Hamlib。", "無線機制御：Pakö に Hamlib が含まれています。")
        A("Control de radios: se usa el Hamlib de WSJT-X instalado en esta PC.", "", "Radio control: using the Hamlib from WSJT-X installed on this PC.", "Funkgerätesteuerung: Hamlib von WSJT-X auf diesem PC wird verwendet.", "Controle de rádios: usando o Hamlib do WSJT-X instalado neste PC.", "Управление трансиверами: используется Hamlib из WSJT-X на этом ПК.", "电台控制：使用本机已安装 WSJT-X 的 Hamlib。", "無線機制御：この PC の WSJT-X の Hamlib を使用します。")
        A("Copiar todo", "", "Copy all", "Alles kopieren", "Copiar tudo", "Копировать всё", "全部复制", "すべてコピー")
        ' Upper-case key; because matching is case-sensitive, it is unrelated to any lower-case
        ' key with the same words.
        A("DIRIGIDO A TI", "", "TO YOU", "AN DICH", "PARA VOCÊ", "ВАМ", "发给你", "あなた宛て")
        ' "{0:F1}" rounds to one decimal: with Codigo "en", arguments 0.26 and "Normal: clocks are
        ' synchronized." give "DT 0.3: time offset in seconds. Normal: clocks are synchronized."
        ' under a culture with a decimal point. {1} is inserted as given, so it can be another
        ' already translated phrase.
        A("DT {0:F1}: desfase de tiempo en segundos. {1}", "", "DT {0:F1}: time offset in seconds. {1}", "DT {0:F1}: Zeitversatz in Sekunden. {1}", "DT {0:F1}: defasagem de tempo em segundos. {1}", "DT {0:F1}: сдвиг времени в секундах. {1}", "DT {0:F1}：时间偏差（秒）。{1}", "DT {0:F1}：時間のずれ（秒）。{1}")
        ' Key without accents ("senal", "debil"); the Spanish cell restores "señal" and "débil".
        A("Decodificado con AP (usando indicativos ya conocidos) para una senal muy debil.",
"Decodificado con AP (usando indicativos ya conocidos) para una señal muy débil.",
"Decoded with AP (using already known callsigns) for a very weak signal.",
"Mit AP dekodiert (bekannte Rufzeichen genutzt) bei sehr schwachem Signal.",
"Decodificado com AP (usando indicativos já conhecidos) para um sinal muito fraco.",
"Декодировано с AP (по известным позывным) для очень слабого сигнала.",
"使用 AP（利用已知呼号）解码的极弱信号。",
"AP（既知のコールサインを利用）で解読した非常に弱い信号。")
        A("Decodificado con OSD (segundo intento, para senales muy debiles).",
"Decodificado con OSD (segundo intento, para señales muy débiles).",
"Decoded with OSD (second attempt, for very weak signals).",
"Mit OSD dekodiert (zweiter Versuch, für sehr schwache Signale).",
"Decodificado com OSD (segunda tentativa, para sinais muito fracos).",
"Декодировано с OSD (вторая попытка для очень слабых сигналов).",
"使用 OSD 解码（针对极弱信号的第二次尝试）。",
"OSD で解読（非常に弱い信号向けの再試行）。")
        A("Desde (opcional)", "", "From (optional)", "Von (optional)", "De (opcional)", "С (необязательно)", "起始（可选）", "開始（任意）")
        A("Detener", "", "Stop", "Stopp", "Parar", "Стоп", "停止", "停止")
        ' With Codigo "en" and argument 3, Tr gives "Stopped by watchdog (3 transmissions of the
        ' same message)".
        A("Detenido por vigilancia ({0} transmisiones del mismo mensaje)", "", "Stopped by watchdog ({0} transmissions of the same message)", "Durch Watchdog gestoppt ({0} Sendungen derselben Nachricht)", "Parado pelo watchdog ({0} transmissões da mesma mensagem)", "Остановлено сторожем ({0} передач одного сообщения)", "看门狗已停止（同一消息已发射 {0} 次）", "ウォッチドッグで停止（同じメッセージを {0} 回送信）")
        A("Detenido", "", "Stopped", "Gestoppt", "Parado", "Остановлено", "已停止", "停止中")
        ' With Codigo "en" and arguments 8500.4, 42.3 and "EK70", Tr gives "Distance: 8,500 km,
        ' bearing 42° from your station (EK70)" under an English culture: N0 groups thousands and
        ' drops decimals, F0 rounds to whole degrees. Only the Spanish cell writes "grados"; the
        ' others use the degree sign.
        A("Distancia: {0:N0} km, rumbo {1:F0} grados desde tu estacion ({2})", "Distancia: {0:N0} km, rumbo {1:F0} grados desde tu estación ({2})", "Distance: {0:N0} km, bearing {1:F0}° from your station ({2})", "Entfernung: {0:N0} km, Richtung {1:F0}° von deiner Station ({2})", "Distância: {0:N0} km, rumo {1:F0}° a partir da sua estação ({2})", "Расстояние: {0:N0} км, азимут {1:F0}° от вашей станции ({2})", "距离：{0:N0} km，方位 {1:F0}°（自你的电台 {2}）", "距離：{0:N0} km、方位 {1:F0}°（あなたの局 {2} から）")
        ' Distinct from the shorter "Doble clic para contestar." row that follows; both exist
        ' independently.
        A("Doble clic en un mensaje para contestar.", "", "Double-click a message to answer.", "Doppelklick auf eine Nachricht zum Antworten.", "Clique duas vezes numa mensagem para responder.", "Дважды щёлкните сообщение, чтобы ответить.", "双击消息即可回复。", "メッセージをダブルクリックで応答。")
        A("Doble clic para contestar.", "", "Double-click to answer.", "Doppelklick zum Antworten.", "Clique duas vezes para responder.", "Двойной щелчок — ответить.", "双击以回复。", "ダブルクリックで応答。")
        A("ENVIADO", "", "SENT", "GESENDET", "ENVIADO", "ОТПРАВЛЕНО", "已发送", "送信")
        A("ERROR", "", "ERROR", "FEHLER", "ERRO", "ОШИБКА", "错误", "エラー")
        A("El comunicador Bribri", "", "The Bribri communicator", "Der Bribri-Kommunikator", "O comunicador Bribri", "Коммуникатор брибри", "布里布里通讯者", "ブリブリのコミュニケーター")
        ' "EK70" here is literal example text, not a placeholder.
        A("El grid debe tener 4 caracteres, por ejemplo EK70.", "", "The grid must have 4 characters, for example EK70.", "Der Locator muss 4 Zeichen haben, z. B. EK70.", "O grid deve ter 4 caracteres, por exemplo EK70.", "Локатор должен иметь 4 символа, например EK70.", "网格必须为 4 个字符，例如 EK70。", "グリッドは 4 文字です（例：EK70）。")
        ' Two placeholders in the same order in every language; a call with only one argument
        ' returns the text unformatted through the caught FormatException.
        A("El mensaje '{0}' no es valido para FT8 (codigo {1}).", "El mensaje '{0}' no es válido para FT8 (código {1}).", "The message '{0}' is not valid for FT8 (code {1}).", "Die Nachricht '{0}' ist für FT8 ungültig (Code {1}).", "A mensagem '{0}' não é válida para FT8 (código {1}).", "Сообщение '{0}' недопустимо для FT8 (код {1}).", "消息 '{0}' 不是有效的 FT8 消息（代码 {1}）。", "メッセージ '{0}' は FT8 では無効です（コード {1}）。")
        A("El radio dejo de responder por CAT.", "El radio dejó de responder por CAT.", "The radio stopped responding over CAT.", "Das Funkgerät antwortet nicht mehr über CAT.", "O rádio parou de responder por CAT.", "Трансивер перестал отвечать по CAT.", "电台已停止响应 CAT。", "無線機が CAT に応答しなくなりました。")
        A("El radio no responde por CAT (revisa puerto, velocidad y la direccion CI-V).",
"El radio no responde por CAT (revisa puerto, velocidad y la dirección CI-V).",
"The radio does not respond over CAT (check port, baud rate and CI-V address).",
"Das Funkgerät antwortet nicht über CAT (Port, Baudrate und CI-V-Adresse prüfen).",
"O rádio não responde por CAT (verifique porta, velocidade e endereço CI-V).",
"Трансивер не отвечает по CAT (проверьте порт, скорость и адрес CI-V).",
"电台未响应 CAT（请检查端口、波特率和 CI-V 地址）。",
"無線機が CAT に応答しません（ポート、速度、CI-V アドレスを確認）。")
        ' This row describes {0} as MHz while "Conectado. Frecuencia del radio: {0} Hz" describes
        ' it as Hz; the table converts nothing, so the value must already be in the unit its text
        ' states.
        A("El radio responde. Frecuencia: {0} MHz", "", "The radio responds. Frequency: {0} MHz", "Das Funkgerät antwortet. Frequenz: {0} MHz", "O rádio responde. Frequência: {0} MHz", "Трансивер отвечает. Частота: {0} МГц", "电台已响应。频率：{0} MHz", "無線機が応答しました。周波数：{0} MHz")
        ' Accented Spanish cell ("respondió") for an unaccented key.
        A("El radio respondio {0}", "El radio respondió {0}", "The radio answered {0}", "Das Funkgerät antwortete {0}", "O rádio respondeu {0}", "Трансивер ответил {0}", "电台返回 {0}", "無線機の応答：{0}")
        A("El usuario de eQSL normalmente es tu indicativo.", "", "The eQSL user name is usually your callsign.", "Der eQSL-Benutzername ist normalerweise dein Rufzeichen.", "O usuário do eQSL normalmente é seu indicativo.", "Имя пользователя eQSL обычно ваш позывной.", "eQSL 用户名通常就是你的呼号。", "eQSL のユーザー名は通常あなたのコールサインです。")
        A("Elige el puerto CAT.", "", "Choose the CAT port.", "Wähle den CAT-Port.", "Escolha a porta CAT.", "Выберите порт CAT.", "请选择 CAT 端口。", "CAT ポートを選んでください。")
        ' Menu paths such as "Configurar > Puerto PTT" are plain text, translated per language;
        ' they are not links to any menu item.
        A("Elige el puerto del PTT en Configurar > Puerto PTT.", "", "Choose the PTT port in Settings > PTT port.", "Wähle den PTT-Port unter Einstellungen > PTT-Port.", "Escolha a porta do PTT em Configurar > Porta PTT.", "Выберите порт PTT в Настройки > Порт PTT.", "请在 设置 > PTT 端口 中选择 PTT 端口。", "設定 > PTT ポート で PTT ポートを選んでください。")
        A("Elige la entrada de audio en Configurar > Entrada de audio.", "", "Choose the audio input in Settings > Audio input.", "Wähle den Audioeingang unter Einstellungen > Audioeingang.", "Escolha a entrada de áudio em Configurar > Entrada de áudio.", "Выберите аудиовход в Настройки > Аудиовход.", "请在 设置 > 音频输入 中选择音频输入。", "設定 > 音声入力 で入力を選んでください。")
        A("Elige la salida de audio en Configurar > Salida de audio.", "", "Choose the audio output in Settings > Audio output.", "Wähle den Audioausgang unter Einstellungen > Audioausgang.", "Escolha a saída de áudio em Configurar > Saída de áudio.", "Выберите аудиовыход в Настройки > Аудиовыход.", "请在 设置 > 音频输出 中选择音频输出。", "設定 > 音声出力 で出力を選んでください。")
    End Sub

    ''' <summary>
    ''' Second section; it runs after Cargar1, so any key repeated here would replace Cargar1's row.
    ''' </summary>
    Private Sub Cargar2()
        A("Elige tu log completo (ADIF) para marcar lo ya trabajado", "", "Choose your full log (ADIF) to mark what you have worked", "Wähle dein vollständiges Log (ADIF), um Gearbeitetes zu markieren", "Escolha seu log completo (ADIF) para marcar o já trabalhado", "Выберите полный журнал (ADIF), чтобы отмечать проведённые", "选择完整日志（ADIF）以标记已通联", "交信済みを示すため完全なログ（ADIF）を選んでください")
        ' Same ChrW technique for the Chinese quote marks, here nested inside full-width
        ' parentheses.
        A("Elige un radio de la lista (o '(Ninguno)').", "", "Choose a radio from the list (or '(None)').", "Wähle ein Funkgerät aus der Liste (oder '(Keins)').", "Escolha um rádio da lista (ou '(Nenhum)').", "Выберите трансивер из списка (или '(Нет)').", "请从列表中选择电台（或" & ChrW(&H201C) & "（无）" & ChrW(&H201D) & "）。", "リストから無線機を選んでください（または「（なし）」）。")
        A("Elige un radio de la lista.", "", "Choose a radio from the list.", "Wähle ein Funkgerät aus der Liste.", "Escolha um rádio da lista.", "Выберите трансивер из списка.", "请从列表中选择电台。", "リストから無線機を選んでください。")
        A("Entrada de audio (RX)", "", "Audio input (RX)", "Audioeingang (RX)", "Entrada de áudio (RX)", "Аудиовход (RX)", "音频输入（接收）", "音声入力（RX）")
        ' The key stays unaccented ("Envia", "Seldetec") and the Spanish column supplies "Envía" and
        ' "Pakö". The text has no placeholders, so no arguments are expected.
        A("Envia a pskreporter.info las estaciones que Seldetec escucha (cada 5 minutos). Aparecen en el mapa de PSKReporter como escuchadas por tu indicativo.",
"Envía a pskreporter.info las estaciones que Pakö escucha (cada 5 minutos). Aparecen en el mapa de PSKReporter como escuchadas por tu indicativo.",
"Sends the stations Pakö hears to pskreporter.info (every 5 minutes). They appear on the PSKReporter map as heard by your callsign.",
"Sendet die von Pakö gehörten Stationen an pskreporter.info (alle 5 Minuten). Sie erscheinen auf der PSKReporter-Karte als von deinem Rufzeichen gehört.",
"Envia ao pskreporter.info as estações que o Pakö escuta (a cada 5 minutos). Elas aparecem no mapa do PSKReporter como ouvidas pelo seu indicativo.",
"Отправляет на pskreporter.info станции, которые слышит Pakö (каждые 5 минут). Они появляются на карте PSKReporter как услышанные вашим позывным.",
"每 5 分钟将 Pakö 收到的电台上报到 pskreporter.info，并在 PSKReporter 地图上显示为由你的呼号收到。",
"Pakö が受信した局を 5 分ごとに pskreporter.info へ送信します。PSKReporter の地図にあなたのコールで受信した局として表示されます。")
        ' {0} receives whatever object is passed, converted to text under the current culture.
        A("Error al transmitir: {0}", "", "Transmit error: {0}", "Sendefehler: {0}", "Erro ao transmitir: {0}", "Ошибка передачи: {0}", "发射错误：{0}", "送信エラー：{0}")
        A("Error de conexion: {0}", "Error de conexión: {0}", "Connection error: {0}", "Verbindungsfehler: {0}", "Erro de conexão: {0}", "Ошибка соединения: {0}", "连接错误：{0}", "接続エラー：{0}")
        A("Escribe la API key primero.", "", "Enter the API key first.", "Gib zuerst den API-Schlüssel ein.", "Digite a chave API primeiro.", "Сначала введите API-ключ.", "请先输入 API 密钥。", "先に API キーを入力してください。")
        ' The Spanish cell differs from the key only in "estación".
        A("Escribe tu indicativo y tu grid en Configurar > Mi estacion.", "Escribe tu indicativo y tu grid en Configurar > Mi estación.", "Enter your callsign and grid in Settings > My station.", "Gib Rufzeichen und Locator unter Einstellungen > Meine Station ein.", "Digite seu indicativo e grid em Configurar > Minha estação.", "Введите позывной и локатор в Настройки > Моя станция.", "请在 设置 > 我的电台 中输入呼号和网格。", "設定 > 自局 でコールサインとグリッドを入力してください。")
        A("Escribe un indicativo valido.", "Escribe un indicativo válido.", "Enter a valid callsign.", "Gib ein gültiges Rufzeichen ein.", "Digite um indicativo válido.", "Введите правильный позывной.", "请输入有效的呼号。", "有効なコールサインを入力してください。")
        A("Escuchar", "", "Listen", "Hören", "Ouvir", "Приём", "接收", "受信")
        ' The odd and even rows are separate keys differing in one word each.
        A("Esperando el proximo ciclo impar...", "Esperando el próximo ciclo impar...", "Waiting for the next odd cycle...", "Warte auf den nächsten ungeraden Zyklus...", "Aguardando o próximo ciclo ímpar...", "Ожидание следующего нечётного цикла...", "等待下一个奇数周期...", "次の奇数サイクルを待っています...")
        A("Esperando el proximo ciclo par...", "Esperando el próximo ciclo par...", "Waiting for the next even cycle...", "Warte auf den nächsten geraden Zyklus...", "Aguardando o próximo ciclo par...", "Ожидание следующего чётного цикла...", "等待下一个偶数周期...", "次の偶数サイクルを待っています...")
        A("Esperando inicio de ciclo...", "", "Waiting for cycle start...", "Warte auf Zyklusbeginn...", "Aguardando início do ciclo...", "Ожидание начала цикла...", "等待周期开始...", "サイクル開始を待っています...")
        A("Frecuencia del radio, leida por CAT (Hamlib).", "Frecuencia del radio, leída por CAT (Hamlib).", "Radio frequency, read by CAT (Hamlib).", "Frequenz des Funkgeräts, per CAT gelesen (Hamlib).", "Frequência do rádio, lida por CAT (Hamlib).", "Частота трансивера, считанная по CAT (Hamlib).", "电台频率，通过 CAT 读取（Hamlib）。", "CAT（Hamlib）で読み取った無線機の周波数。")
        ' "{0:F0}" rounds to whole hertz with no group separator: 1500.4 prints "1500". The double
        ' spaces around "->" are kept exactly as written.
        A("Freq {0:F0}: frecuencia de audio en Hz  ->  en el aire: {1}", "", "Freq {0:F0}: audio frequency in Hz  ->  on the air: {1}", "Freq {0:F0}: Audiofrequenz in Hz  ->  auf Sendung: {1}", "Freq {0:F0}: frequência de áudio em Hz  ->  no ar: {1}", "Freq {0:F0}: звуковая частота, Гц  ->  в эфире: {1}", "Freq {0:F0}：音频频率（Hz） ->  空中：{1}", "Freq {0:F0}：音声周波数（Hz） ->  電波：{1}")
        A("Freq: {0:F0} Hz de audio  ->  en el aire: {1}", "", "Freq: {0:F0} Hz audio  ->  on the air: {1}", "Freq: {0:F0} Hz Audio  ->  auf Sendung: {1}", "Freq: {0:F0} Hz de áudio  ->  no ar: {1}", "Freq: {0:F0} Гц звук  ->  в эфире: {1}", "Freq：音频 {0:F0} Hz ->  空中：{1}", "Freq：音声 {0:F0} Hz ->  電波：{1}")
        A("Grid (4 car.)", "", "Grid (4 chars)", "Locator (4 Zeichen)", "Grid (4 car.)", "Локатор (4 симв.)", "网格（4 位）", "グリッド（4 文字）")
        A("Guardar", "", "Save", "Speichern", "Salvar", "Сохранить", "保存", "保存")
        A("Hasta (opcional)", "", "To (optional)", "Bis (optional)", "Até (opcional)", "По (необязательно)", "截止（可选）", "終了（任意）")
        A("Idioma", "", "Language", "Sprache", "Idioma", "Язык", "语言", "言語")
        A("Indicativo", "", "Callsign", "Rufzeichen", "Indicativo", "Позывной", "呼号", "コールサイン")
        ' The Chinese cell starts with a ChrW call, so the whole cell is a concatenation
        ' expression rather than a single literal.
        A("La fecha 'Desde' es posterior a 'Hasta'.", "", "The 'From' date is after the 'To' date.", "Das 'Von'-Datum liegt nach dem 'Bis'-Datum.", "A data 'De' é posterior a 'Até'.", "Дата «С» позже даты «По».", ChrW(&H201C) & "起始" & ChrW(&H201D) & "日期晚于" & ChrW(&H201C) & "截止" & ChrW(&H201D) & "日期。", "「開始」日が「終了」日より後です。")
        A("Limpiar", "", "Clear", "Leeren", "Limpar", "Очистить", "清除", "消去")
        A("Listo para llamar CQ", "", "Ready to call CQ", "Bereit, CQ zu rufen", "Pronto para chamar CQ", "Готов звать CQ", "准备呼叫 CQ", "CQ を出す準備ができました")
        A("Llamar CQ", "", "Call CQ", "CQ rufen", "Chamar CQ", "Позвать CQ", "呼叫 CQ", "CQ を出す")
        ' Accented Spanish cell ("rechazó", "envío") for an unaccented key.
        A("LoTW rechazo el envio", "LoTW rechazó el envío", "LoTW rejected the upload", "LoTW hat den Upload abgelehnt", "O LoTW rejeitou o envio", "LoTW отклонил загрузку", "LoTW 拒绝了上传", "LoTW がアップロードを拒否しました")
        A("Log QSO", "", "Log QSO", "QSO loggen", "Log QSO", "Запись QSO", "记录 QSO", "QSO 記録")
        A("Log adicional para colores (ya trabajados)...", "", "Extra log for colors (already worked)...", "Zusätzliches Log für Farben (gearbeitet)...", "Log adicional para cores (já trabalhados)...", "Доп. журнал для цветов (проведённые)...", "用于着色的附加日志（已通联）...", "色分け用の追加ログ（交信済み）...")
        ' "Enter" stays in Latin letters in every cell, matching the key name on the keyboard.
        A("Mensaje (Enter = cambiarlo)", "", "Message (Enter = change it)", "Nachricht (Enter = ändern)", "Mensagem (Enter = alterar)", "Сообщение (Enter = изменить)", "消息（回车 = 修改）", "メッセージ（Enter = 変更）")
        A("Mensaje", "", "Message", "Nachricht", "Mensagem", "Сообщение", "消息", "メッセージ")
        A("Mi estacion", "Mi estación", "My station", "Meine Station", "Minha estação", "Моя станция", "我的电台", "自局")
        A("Modo cambiado: transmision detenida", "Modo cambiado: transmisión detenida", "Mode changed: transmission stopped", "Modus geändert: Senden gestoppt", "Modo alterado: transmissão parada", "Режим изменён: передача остановлена", "模式已更改：发射已停止", "モード変更：送信を停止しました")
        A("Modo", "", "Mode", "Modus", "Modo", "Режим", "模式", "モード")
        A("Mostrar:", "", "Show:", "Anzeigen:", "Mostrar:", "Показать:", "显示：", "表示：")
        ' The numbers in the text are literal; there are no placeholders.
        A("Muy debil, cerca del limite del modo (FT8 unos -24 dB, FT4 unos -17 dB).", "Muy débil, cerca del límite del modo (FT8 unos -24 dB, FT4 unos -17 dB).", "Very weak, near the mode's limit (FT8 about -24 dB, FT4 about -17 dB).", "Sehr schwach, nahe der Grenze der Betriebsart (FT8 ca. -24 dB, FT4 ca. -17 dB).", "Muito fraco, perto do limite do modo (FT8 cerca de -24 dB, FT4 cerca de -17 dB).", "Очень слабый, у предела режима (FT8 около -24 дБ, FT4 около -17 дБ).", "极弱，接近模式极限（FT8 约 -24 dB，FT4 约 -17 dB）。", "非常に弱い。モードの限界付近（FT8 約 -24 dB、FT4 約 -17 dB）。")
        ' Symbolic key with multi-line literals; in the Chinese cell the literal parts are joined
        ' with ChrW quote marks, and the line breaks still come from the literal parts.
        A("NOTA_CAT",
"Hamlib es el mismo control de radios que usa WSJT-X (más de 300 modelos).
El puerto CAT es el del cable de control (CI-V en Icom), no el del PTT.
Icom: la velocidad debe coincidir con 'CI-V Baud' del menú del radio
(si está en Auto, usa 9600) y la dirección CI-V debe ser la de fábrica.
Cierra WSJT-X u otro programa que use el mismo puerto.",
"Hamlib is the same radio control used by WSJT-X (over 300 models).
The CAT port is the control cable port (CI-V on Icom), not the PTT port.
Icom: the baud rate must match 'CI-V Baud' in the radio menu
(if set to Auto, use 9600) and the CI-V address must be the default.
Close WSJT-X or any other program using the same port.",
"Hamlib ist dieselbe Gerätesteuerung wie in WSJT-X (über 300 Modelle).
Der CAT-Port ist der des Steuerkabels (CI-V bei Icom), nicht der PTT-Port.
Icom: die Baudrate muss 'CI-V Baud' im Menü entsprechen
(bei Auto 9600 verwenden), die CI-V-Adresse muss ab Werk sein.
Schließe WSJT-X oder andere Programme, die denselben Port nutzen.",
"Hamlib é o mesmo controle de rádios usado pelo WSJT-X (mais de 300 modelos).
A porta CAT é a do cabo de controle (CI-V na Icom), não a do PTT.
Icom: a velocidade deve coincidir com 'CI-V Baud' do menu do rádio
(se estiver em Auto, use 9600) e o endereço CI-V deve ser o de fábrica.
Feche o WSJT-X ou outro programa que use a mesma porta.",
"Hamlib — то же управление трансиверами, что и в WSJT-X (более 300 моделей).
Порт CAT — порт кабеля управления (CI-V у Icom), не порт PTT.
Icom: скорость должна совпадать с 'CI-V Baud' в меню трансивера
(при Auto используйте 9600), адрес CI-V — заводской.
Закройте WSJT-X и другие программы, использующие этот порт.",
"Hamlib 与 WSJT-X 使用的电台控制相同（支持 300 多种型号）。
CAT 端口是控制线的端口（Icom 为 CI-V），不是 PTT 端口。
Icom：波特率须与电台菜单中的" & ChrW(&H201C) & "CI-V Baud" & ChrW(&H201D) & "一致
（若为 Auto，请用 9600），CI-V 地址须为出厂值。
请关闭 WSJT-X 或其他使用同一端口的程序。",
"Hamlib は WSJT-X と同じ無線機制御です（300 機種以上）。
CAT ポートは制御ケーブル（Icom は CI-V）のポートで、PTT 用ではありません。
Icom：速度は無線機メニューの「CI-V Baud」と一致させてください
（Auto の場合は 9600）。CI-V アドレスは工場出荷値にします。
同じポートを使う WSJT-X などのプログラムは閉じてください。")
        ' Symbolic key with no placeholders, returned as is by Tr.
        A("NOTA_LOTW",
"Station Location: exactamente el nombre que tiene en TQSL.
Fechas: marca la casilla solo si quieres limitar el rango
(por ejemplo, a la vigencia de tu certificado).",
"Station Location: exactly the name it has in TQSL.
Dates: tick the box only if you want to limit the range
(for example, to your certificate's validity).",
"Station Location: genau der Name wie in TQSL.
Daten: Kästchen nur ankreuzen, um den Bereich zu begrenzen
(z. B. auf die Gültigkeit deines Zertifikats).",
"Station Location: exatamente o nome que tem no TQSL.
Datas: marque a caixa só se quiser limitar o período
(por exemplo, à validade do seu certificado).",
"Station Location: точно такое имя, как в TQSL.
Даты: отметьте, только если нужно ограничить период
(например, сроком действия сертификата).",
"Station Location：须与 TQSL 中的名称完全一致。
日期：仅在需要限制范围时勾选
（例如证书的有效期）。",
"Station Location：TQSL での名前と完全に同じにします。
日付：範囲を限定したい場合のみチェック
（例：証明書の有効期間）。")
        ' Symbolic key with one placeholder: called without an argument it shows "{0}" literally.
        A("NOTA_QRZ",
"La API key está en QRZ.com > Logbook > Settings.
Debe ser la del logbook de {0} (el indicativo de Pakö).",
"The API key is in QRZ.com > Logbook > Settings.
It must be the logbook of {0} (Pakö's callsign).",
"Der API-Schlüssel steht unter QRZ.com > Logbook > Settings.
Es muss das Logbuch von {0} sein (Rufzeichen in Pakö).",
"A chave API está em QRZ.com > Logbook > Settings.
Deve ser a do logbook de {0} (o indicativo do Pakö).",
"API-ключ находится в QRZ.com > Logbook > Settings.
Это должен быть журнал {0} (позывной в Pakö).",
"API 密钥位于 QRZ.com > Logbook > Settings。
必须是 {0} 的日志（Pakö 中的呼号）。",
"API キーは QRZ.com > Logbook > Settings にあります。
{0}（Pakö のコールサイン）のログブックのキーを使ってください。")
        ' Each cell here joins two single-line literals with vbCrLf, so the break is written
        ' explicitly as a carriage return plus line feed instead of coming from a multi-line
        ' literal.
        A("NO_HAMLIB", "No encuentro Hamlib. Descarga hamlib-w64 (4.x) de GitHub (Hamlib/Hamlib, Releases)," & vbCrLf & "descomprímelo e indica aquí la carpeta que contiene rigctld.exe.",
"Hamlib not found. Download hamlib-w64 (4.x) from GitHub (Hamlib/Hamlib, Releases)," & vbCrLf & "unzip it and choose here the folder that contains rigctld.exe.",
"Hamlib nicht gefunden. Lade hamlib-w64 (4.x) von GitHub (Hamlib/Hamlib, Releases)," & vbCrLf & "entpacke es und wähle hier den Ordner mit rigctld.exe.",
"Hamlib não encontrado. Baixe hamlib-w64 (4.x) do GitHub (Hamlib/Hamlib, Releases)," & vbCrLf & "descompacte e indique aqui a pasta que contém rigctld.exe.",
"Hamlib не найден. Скачайте hamlib-w64 (4.x) с GitHub (Hamlib/Hamlib, Releases)," & vbCrLf & "распакуйте и укажите здесь папку с rigctld.exe.",
"未找到 Hamlib。请从 GitHub（Hamlib/Hamlib，Releases）下载 hamlib-w64（4.x），" & vbCrLf & "解压后在此选择包含 rigctld.exe 的文件夹。",
"Hamlib が見つかりません。GitHub（Hamlib/Hamlib、Releases）から hamlib-w64（4.x）を" & vbCrLf & "ダウンロードして展開し、rigctld.exe のあるフォルダーを指定してください。")
        ' Short upper-case key; every cell is filled, so no fallback applies here.
        A("NUEVO", "", "NEW", "NEU", "NOVO", "НОВАЯ", "新", "新")
        A("Nadie en espera: volviendo a llamar CQ", "", "Nobody waiting: calling CQ again", "Niemand wartet: wieder CQ rufen", "Ninguém esperando: voltando a chamar CQ", "Никто не ждёт: снова зовём CQ", "无人等待：重新呼叫 CQ", "待ち局なし：再び CQ を出します")
        ' Capitalised "Ninguno" is a different key from the lower-case "ninguno" row in Cargar4.
        A("Ninguno", "", "None", "Keins", "Nenhum", "Нет", "无", "なし")
        A("Nivel", "", "Level", "Pegel", "Nível", "Уровень", "电平", "レベル")
        ' Accented Spanish cell ("funcionó") for an unaccented key.
        A("No funciono: {0}", "No funcionó: {0}", "It did not work: {0}", "Hat nicht funktioniert: {0}", "Não funcionou: {0}", "Не удалось: {0}", "未成功：{0}", "うまくいきませんでした：{0}")
        A("No hay QSOs pendientes de subir.", "", "There are no QSOs pending upload.", "Keine QSOs zum Hochladen ausstehend.", "Não há QSOs pendentes de envio.", "Нет QSO, ожидающих загрузки.", "没有待上传的通联。", "アップロード待ちの QSO はありません。")
        A("No hay un QSO en curso para registrar.", "", "There is no QSO in progress to log.", "Kein laufendes QSO zum Loggen.", "Não há QSO em andamento para registrar.", "Нет текущего QSO для записи.", "没有正在进行的通联可记录。", "記録する進行中の QSO がありません。")
        ' {0} receives the folder text as passed.
        A("No se encontro rigctld.exe (Hamlib) en {0}", "No se encontró rigctld.exe (Hamlib) en {0}", "rigctld.exe (Hamlib) not found in {0}", "rigctld.exe (Hamlib) nicht gefunden in {0}", "rigctld.exe (Hamlib) não encontrado em {0}", "rigctld.exe (Hamlib) не найден в {0}", "在 {0} 中找不到 rigctld.exe（Hamlib）", "{0} に rigctld.exe（Hamlib）が見つかりません")
        A("No se pudo abrir la entrada de audio: {0}", "", "Could not open the audio input: {0}", "Audioeingang konnte nicht geöffnet werden: {0}", "Não foi possível abrir a entrada de áudio: {0}", "Не удалось открыть аудиовход: {0}", "无法打开音频输入：{0}", "音声入力を開けません：{0}")
        ' Two placeholders; every cell keeps {0} before {1}.
        A("No se pudo abrir {0}: {1}", "", "Could not open {0}: {1}", "{0} konnte nicht geöffnet werden: {1}", "Não foi possível abrir {0}: {1}", "Не удалось открыть {0}: {1}", "无法打开 {0}：{1}", "{0} を開けません：{1}")
        A("No se pudo conectar con rigctld.", "", "Could not connect to rigctld.", "Keine Verbindung zu rigctld.", "Não foi possível conectar ao rigctld.", "Не удалось подключиться к rigctld.", "无法连接 rigctld。", "rigctld に接続できません。")
        A("No se pudo enviar a PSKReporter: {0}", "", "Could not send to PSKReporter: {0}", "Senden an PSKReporter fehlgeschlagen: {0}", "Não foi possível enviar ao PSKReporter: {0}", "Не удалось отправить в PSKReporter: {0}", "无法发送到 PSKReporter：{0}", "PSKReporter へ送信できません：{0}")
        A("No se pudo guardar el log: {0}", "", "Could not save the log: {0}", "Log konnte nicht gespeichert werden: {0}", "Não foi possível salvar o log: {0}", "Не удалось сохранить журнал: {0}", "无法保存日志：{0}", "ログを保存できません：{0}")
        A("No se pudo guardar la configuracion: {0}", "No se pudo guardar la configuración: {0}", "Could not save the settings: {0}", "Einstellungen konnten nicht gespeichert werden: {0}", "Não foi possível salvar a configuração: {0}", "Не удалось сохранить настройки: {0}", "无法保存设置：{0}", "設定を保存できません：{0}")
        A("No se pudo iniciar Tune: {0}", "", "Could not start Tune: {0}", "Tune konnte nicht gestartet werden: {0}", "Não foi possível iniciar o Tune: {0}", "Не удалось запустить Tune: {0}", "无法启动 Tune：{0}", "Tune を開始できません：{0}")
        A("No se pudo leer la configuracion guardada: {0}", "No se pudo leer la configuración guardada: {0}", "Could not read the saved settings: {0}", "Gespeicherte Einstellungen konnten nicht gelesen werden: {0}", "Não foi possível ler a configuração salva: {0}", "Не удалось прочитать сохранённые настройки: {0}", "无法读取已保存的设置：{0}", "保存された設定を読み込めません：{0}")
        A("No se pudo validar la API key.", "", "Could not validate the API key.", "API-Schlüssel konnte nicht geprüft werden.", "Não foi possível validar a chave API.", "Не удалось проверить API-ключ.", "无法验证 API 密钥。", "API キーを確認できません。")
        A("Normal: los relojes estan sincronizados.", "Normal: los relojes están sincronizados.", "Normal: clocks are synchronized.", "Normal: die Uhren sind synchron.", "Normal: os relógios estão sincronizados.", "Норма: часы синхронизированы.", "正常：时钟已同步。", "正常：時計は同期しています。")
        ' "14.080" is literal text; the row reads no frequency.
        A("Otra frecuencia de dial en MHz (ej. 14.080). Si esta vacia se usa la de la lista.", "Otra frecuencia de dial en MHz (ej. 14.080). Si está vacía se usa la de la lista.", "Another dial frequency in MHz (e.g. 14.080). If empty, the one from the list is used.", "Andere Skalenfrequenz in MHz (z. B. 14.080). Wenn leer, wird die aus der Liste verwendet.", "Outra frequência de dial em MHz (ex. 14.080). Se vazia, usa-se a da lista.", "Другая частота в МГц (напр. 14.080). Если пусто — берётся из списка.", "其他频率（MHz，如 14.080）。为空时使用列表中的频率。", "別のダイヤル周波数（MHz、例 14.080）。空欄ならリストの周波数を使います。")
        ' Accented upper-case Spanish cell ("PAÍS") for an unaccented key.
        A("PAIS NUEVO: nunca lo has trabajado.", "PAÍS NUEVO: nunca lo has trabajado.", "NEW COUNTRY: you have never worked it.", "NEUES LAND: noch nie gearbeitet.", "PAÍS NOVO: você nunca o trabalhou.", "НОВАЯ СТРАНА: вы её ещё не проводили.", "新国家：你从未通联过。", "新エンティティ：まだ交信したことがありません。")
        A("PTT ACTIVADO (prueba). Configurar > Probar PTT para soltarlo.", "", "PTT ON (test). Settings > Test PTT to release it.", "PTT EIN (Test). Einstellungen > PTT testen zum Loslassen.", "PTT ATIVADO (teste). Configurar > Testar PTT para soltá-lo.", "PTT ВКЛЮЧЁН (тест). Настройки > Проверить PTT — отпустить.", "PTT 已按下（测试）。设置 > 测试 PTT 可释放。", "PTT オン（テスト）。設定 > PTT テスト で解除。")
    End Sub

    ''' <summary>
    ''' Third section of rows, loaded after Cargar2.
    ''' </summary>
    Private Sub Cargar3()
        A("PTT soltado", "", "PTT released", "PTT losgelassen", "PTT solto", "PTT отпущен", "PTT 已释放", "PTT 解除")
        ' This and the next key differ only in the listed seconds, which are literal text.
        A("Par (00/15/30/45)", "", "Even (00/15/30/45)", "Gerade (00/15/30/45)", "Par (00/15/30/45)", "Чётн. (00/15/30/45)", "偶数 (00/15/30/45)", "偶数 (00/15/30/45)")
        A("Par (00/30)", "", "Even (00/30)", "Gerade (00/30)", "Par (00/30)", "Чётн. (00/30)", "偶数 (00/30)", "偶数 (00/30)")
        A("Para subir a LoTW falta la Station Location (tal como se llama en TQSL).", "", "To upload to LoTW the Station Location is missing (as named in TQSL).", "Für LoTW fehlt die Station Location (wie in TQSL benannt).", "Para enviar ao LoTW falta a Station Location (como está no TQSL).", "Для загрузки в LoTW не указана Station Location (как в TQSL).", "上传到 LoTW 需要 Station Location（与 TQSL 中一致）。", "LoTW へのアップロードには Station Location（TQSL での名前）が必要です。")
        A("Para subir a LoTW selecciona el archivo tqsl.exe.", "", "To upload to LoTW, select the tqsl.exe file.", "Für LoTW wähle die Datei tqsl.exe.", "Para enviar ao LoTW, selecione o arquivo tqsl.exe.", "Для загрузки в LoTW выберите файл tqsl.exe.", "上传到 LoTW 请选择 tqsl.exe 文件。", "LoTW へのアップロードには tqsl.exe を選んでください。")
        A("Para subir a QRZ falta la API key.", "", "To upload to QRZ the API key is missing.", "Für QRZ fehlt der API-Schlüssel.", "Para enviar ao QRZ falta a chave API.", "Для загрузки в QRZ нужен API-ключ.", "上传到 QRZ 需要 API 密钥。", "QRZ へのアップロードには API キーが必要です。")
        ' Accented Spanish cell ("contraseña").
        A("Para subir a eQSL faltan el usuario o la contrasena.", "Para subir a eQSL faltan el usuario o la contraseña.", "To upload to eQSL the user name or password is missing.", "Für eQSL fehlen Benutzername oder Passwort.", "Para enviar ao eQSL faltam o usuário ou a senha.", "Для загрузки в eQSL нужны имя пользователя и пароль.", "上传到 eQSL 需要用户名和密码。", "eQSL へのアップロードにはユーザー名とパスワードが必要です。")
        ' {0} receives the service name as passed.
        A("Primero configura {0} en Configurar > Servicios de log.", "", "First set up {0} in Settings > Log services.", "Richte zuerst {0} unter Einstellungen > Log-Dienste ein.", "Primeiro configure {0} em Configurar > Serviços de log.", "Сначала настройте {0} в Настройки > Сервисы журнала.", "请先在 设置 > 日志服务 中配置 {0}。", "まず 設定 > ログサービス で {0} を設定してください。")
        A("Probar PTT", "", "Test PTT", "PTT testen", "Testar PTT", "Проверить PTT", "测试 PTT", "PTT テスト")
        A("Probar", "", "Test", "Testen", "Testar", "Проверить", "测试", "テスト")
        A("Programas", "", "Programs", "Programme", "Programas", "Программы", "程序", "プログラム")
        A("Proximo mensaje: {0}", "Próximo mensaje: {0}", "Next message: {0}", "Nächste Nachricht: {0}", "Próxima mensagem: {0}", "Следующее сообщение: {0}", "下一条消息：{0}", "次のメッセージ：{0}")
        ' {0} is the number of seconds shown in the text; the row itself enforces no limit.
        A("Prueba de PTT terminada (maximo {0} s)", "Prueba de PTT terminada (máximo {0} s)", "PTT test finished (maximum {0} s)", "PTT-Test beendet (maximal {0} s)", "Teste de PTT terminado (máximo {0} s)", "Проверка PTT завершена (максимум {0} с)", "PTT 测试结束（最长 {0} 秒）", "PTT テスト終了（最大 {0} 秒）")
        A("Puerto CAT", "", "CAT port", "CAT-Port", "Porta CAT", "Порт CAT", "CAT 端口", "CAT ポート")
        A("Puerto PTT (RTS)", "", "PTT port (RTS)", "PTT-Port (RTS)", "Porta PTT (RTS)", "Порт PTT (RTS)", "PTT 端口（RTS）", "PTT ポート（RTS）")
        ' Five placeholders: with Codigo "zh" and arguments 3, 10, 2, 1 and 0, Tr gives the text
        ' with "3/10" and the counts 2, 1, 0 in order. Fewer than five arguments leave the braces
        ' in place through the caught FormatException.
        A("QRZ: {0} de {1}  (subidos {2}, duplicados {3}, errores {4})", "", "QRZ: {0} of {1}  (uploaded {2}, duplicates {3}, errors {4})", "QRZ: {0} von {1}  (hochgeladen {2}, Duplikate {3}, Fehler {4})", "QRZ: {0} de {1}  (enviados {2}, duplicados {3}, erros {4})", "QRZ: {0} из {1}  (загружено {2}, дубликатов {3}, ошибок {4})", "QRZ：{0}/{1}（已上传 {2}，重复 {3}，错误 {4}）", "QRZ：{0}/{1}（アップロード {2}、重複 {3}、エラー {4}）")
        ' Four keys from here on share the prefix "QSO con {0}"; each is matched as a whole
        ' string.
        A("QSO con {0} cancelado", "", "QSO with {0} cancelled", "QSO mit {0} abgebrochen", "QSO com {0} cancelado", "QSO с {0} отменено", "与 {0} 的通联已取消", "{0} との QSO を中止しました")
        A("QSO con {0} incompleto", "", "QSO with {0} incomplete", "QSO mit {0} unvollständig", "QSO com {0} incompleto", "QSO с {0} не завершено", "与 {0} 的通联未完成", "{0} との QSO は未完了")
        A("QSO con {0} registrado en el log", "", "QSO with {0} saved in the log", "QSO mit {0} im Log gespeichert", "QSO com {0} registrado no log", "QSO с {0} записано в журнал", "与 {0} 的通联已记入日志", "{0} との QSO をログに記録しました")
        A("QSO con {0} terminado", "", "QSO with {0} finished", "QSO mit {0} beendet", "QSO com {0} terminado", "QSO с {0} завершено", "与 {0} 的通联已完成", "{0} との QSO が終了")
        A("QSO terminado", "", "QSO finished", "QSO beendet", "QSO terminado", "QSO завершено", "通联完成", "QSO 終了")
        ' Symbolic key with one placeholder; the blank line inside each literal is part of the
        ' message.
        A("QSO_YA_EN_LOG_SIN_SERVICIOS",
"El QSO con {0} ya está en el log.

No hay ningún servicio marcado para subir automáticamente.
Actívalo en Configurar > Servicios de log.",
"The QSO with {0} is already in the log.

No service is set to upload automatically.
Enable one in Settings > Log services.",
"Das QSO mit {0} ist bereits im Log.

Kein Dienst ist für automatisches Hochladen aktiviert.
Aktiviere einen unter Einstellungen > Log-Dienste.",
"O QSO com {0} já está no log.

Nenhum serviço está marcado para envio automático.
Ative-o em Configurar > Serviços de log.",
"QSO с {0} уже в журнале.

Ни один сервис не отмечен для автоматической загрузки.
Включите его в Настройки > Сервисы журнала.",
"与 {0} 的通联已在日志中。

没有勾选任何自动上传的服务。
请在 设置 > 日志服务 中启用。",
"{0} との QSO はすでにログにあります。

自動アップロードが有効なサービスがありません。
設定 > ログサービス で有効にしてください。")
        A("QSOs en el logbook: {0}", "", "QSOs in the logbook: {0}", "QSOs im Logbuch: {0}", "QSOs no logbook: {0}", "QSO в журнале: {0}", "日志中的通联：{0}", "ログブックの QSO 数：{0}")
        ' Symbolic key with no placeholders. The text only describes the behaviour of this module:
        ' Guardar stores the choice and only Iniciar applies it.
        A("REINICIAR_IDIOMA",
"El idioma se aplica al reiniciar Pakö.
¿Reiniciar ahora?",
"The language is applied when Pakö restarts.
Restart now?",
"Die Sprache wird nach dem Neustart von Pakö übernommen.
Jetzt neu starten?",
"O idioma é aplicado ao reiniciar o Pakö.
Reiniciar agora?",
"Язык применится после перезапуска Pakö.
Перезапустить сейчас?",
"语言将在 Pakö 重启后生效。
现在重启吗？",
"言語は Pakö の再起動後に反映されます。
今すぐ再起動しますか？")
        A("RESPUESTA", "", "RESPONSE", "ANTWORT", "RESPOSTA", "ОТВЕТ", "响应", "応答")
        A("Radio (CAT)", "", "Radio (CAT)", "Funkgerät (CAT)", "Rádio (CAT)", "Трансивер (CAT)", "电台（CAT）", "無線機（CAT）")
        A("Radio (CAT)...", "", "Radio (CAT)...", "Funkgerät (CAT)...", "Rádio (CAT)...", "Трансивер (CAT)...", "电台（CAT）...", "無線機（CAT）...")
        A("Radio", "", "Radio", "Funkgerät", "Rádio", "Трансивер", "电台", "無線機")
        A("Recargar cty.dat y logs", "", "Reload cty.dat and logs", "cty.dat und Logs neu laden", "Recarregar cty.dat e logs", "Перезагрузить cty.dat и журналы", "重新加载 cty.dat 和日志", "cty.dat とログを再読み込み")
        ' Three placeholders; the Japanese cell puts {1} and {2} before {0}, which index binding
        ' handles.
        A("Reportadas {0} estaciones como {1} ({2}):", "", "Reported {0} stations as {1} ({2}):", "{0} Stationen gemeldet als {1} ({2}):", "Reportadas {0} estações como {1} ({2}):", "Отправлено {0} станций от {1} ({2}):", "已上报 {0} 个电台，接收者 {1}（{2}）：", "{1}（{2}）として {0} 局を報告：")
        A("Reportar a PSKReporter", "", "Report to PSKReporter", "An PSKReporter melden", "Reportar ao PSKReporter", "Отправлять в PSKReporter", "上报到 PSKReporter", "PSKReporter に報告")
        A("Reset QSO", "", "Reset QSO", "QSO-Reset", "Reset QSO", "Сброс QSO", "重置 QSO", "QSO リセット")
        A("Respuesta desconocida de QRZ.", "", "Unknown response from QRZ.", "Unbekannte Antwort von QRZ.", "Resposta desconhecida do QRZ.", "Неизвестный ответ от QRZ.", "QRZ 返回未知响应。", "QRZ からの不明な応答。")
        A("Salida de audio (TX)", "", "Audio output (TX)", "Audioausgang (TX)", "Saída de áudio (TX)", "Аудиовыход (TX)", "音频输出（发射）", "音声出力（TX）")
        A("Seguir con cola", "", "Continue with queue", "Warteschlange fortsetzen", "Seguir com a fila", "Продолжать очередь", "继续队列", "待ち行列を続ける")
        A("Selecciona tqsl.exe", "", "Select tqsl.exe", "tqsl.exe auswählen", "Selecione tqsl.exe", "Выберите tqsl.exe", "选择 tqsl.exe", "tqsl.exe を選択")
        ' The signal-quality rows are plain sentences without placeholders.
        A("Senal buena.", "Señal buena.", "Good signal.", "Gutes Signal.", "Sinal bom.", "Хороший сигнал.", "信号良好。", "良好な信号。")
        A("Senal debil, pero se decodifica bien.", "Señal débil, pero se decodifica bien.", "Weak signal, but it decodes well.", "Schwaches Signal, wird aber gut dekodiert.", "Sinal fraco, mas decodifica bem.", "Слабый сигнал, но хорошо декодируется.", "信号较弱，但解码良好。", "弱い信号ですが、問題なく解読できます。")
        A("Senal muy fuerte.", "Señal muy fuerte.", "Very strong signal.", "Sehr starkes Signal.", "Sinal muito forte.", "Очень сильный сигнал.", "信号很强。", "非常に強い信号。")
        A("Servicios de log (QRZ, eQSL, LoTW)...", "", "Log services (QRZ, eQSL, LoTW)...", "Log-Dienste (QRZ, eQSL, LoTW)...", "Serviços de log (QRZ, eQSL, LoTW)...", "Сервисы журнала (QRZ, eQSL, LoTW)...", "日志服务（QRZ、eQSL、LoTW）...", "ログサービス（QRZ、eQSL、LoTW）...")
        A("Servicios de log", "", "Log services", "Log-Dienste", "Serviços de log", "Сервисы журнала", "日志服务", "ログサービス")
        A("Si WSJT-X esta abierto, cierralo: no pueden usar el mismo puerto a la vez.", "Si WSJT-X está abierto, ciérralo: no pueden usar el mismo puerto a la vez.", "If WSJT-X is open, close it: both cannot use the same port at once.", "Ist WSJT-X geöffnet, schließe es: beide können den Port nicht gleichzeitig nutzen.", "Se o WSJT-X estiver aberto, feche-o: não podem usar a mesma porta ao mesmo tempo.", "Если открыт WSJT-X, закройте его: порт нельзя использовать одновременно.", "如果 WSJT-X 已打开，请关闭它：两者不能同时使用同一端口。", "WSJT-X が開いていれば閉じてください。同じポートは同時に使えません。")
        A("Solo busca estaciones de: {0}", "", "Only looking for stations from: {0}", "Sucht nur Stationen aus: {0}", "Procura só estações de: {0}", "Ищет только станции: {0}", "仅寻找来自以下地区的电台：{0}", "次の局のみを募集：{0}")
        ' The numbers 1500 and 2000 are literal text in every cell.
        A("Split (Fake It): mover el VFO para que el audio TX quede entre 1500 y 2000 Hz", "", "Split (Fake It): move the VFO so the TX audio stays between 1500 and 2000 Hz", "Split (Fake It): VFO so verschieben, dass das TX-Audio zwischen 1500 und 2000 Hz bleibt", "Split (Fake It): mover o VFO para o áudio TX ficar entre 1500 e 2000 Hz", "Split (Fake It): сдвигать VFO, чтобы звук TX был между 1500 и 2000 Гц", "分频（Fake It）：移动 VFO，使发射音频保持在 1500–2000 Hz", "スプリット（Fake It）：送信音声が 1500〜2000 Hz になるよう VFO を移動")
        ' {0} receives the service name as passed.
        A("Subir automaticamente cada QSO a {0}", "Subir automáticamente cada QSO a {0}", "Automatically upload each QSO to {0}", "Jedes QSO automatisch zu {0} hochladen", "Enviar automaticamente cada QSO para {0}", "Автоматически загружать каждое QSO в {0}", "自动将每个通联上传到 {0}", "各 QSO を {0} に自動アップロード")
        A("Subir log completo a {0}", "", "Upload full log to {0}", "Vollständiges Log zu {0} hochladen", "Enviar log completo para {0}", "Загрузить весь журнал в {0}", "上传完整日志到 {0}", "ログ全体を {0} にアップロード")
        A("Subir pendientes", "", "Upload pending", "Ausstehende hochladen", "Enviar pendentes", "Загрузить отложенные", "上传待处理项", "保留分をアップロード")
        A("TE DA REPORTE A TI", "", "GIVES YOU A REPORT", "GIBT DIR EINEN RAPPORT", "DÁ REPORTE PARA VOCÊ", "ДАЁТ ВАМ РАПОРТ", "给你信号报告", "あなたにレポート")
        A("TQSL devolvio el codigo {0}", "TQSL devolvió el código {0}", "TQSL returned code {0}", "TQSL gab Code {0} zurück", "O TQSL retornou o código {0}", "TQSL вернул код {0}", "TQSL 返回代码 {0}", "TQSL がコード {0} を返しました")
        A("TQSL esta abierto; cierralo para poder subir", "TQSL está abierto; ciérralo para poder subir", "TQSL is open; close it to upload", "TQSL ist geöffnet; schließe es zum Hochladen", "O TQSL está aberto; feche-o para enviar", "TQSL открыт; закройте его для загрузки", "TQSL 已打开；请关闭后再上传", "TQSL が開いています。アップロードするには閉じてください")
        A("TU QSO QUEDO CONFIRMADO", "TU QSO QUEDÓ CONFIRMADO", "YOUR QSO IS CONFIRMED", "DEIN QSO IST BESTÄTIGT", "SEU QSO FOI CONFIRMADO", "ВАШЕ QSO ПОДТВЕРЖДЕНО", "你的通联已确认", "あなたの QSO が確認されました")
        ' "{0:HH:mm:ss}" needs a date-time argument: 12:30:15 gives "YOUR TRANSMISSION - cycle at
        ' 12:30:15 UTC" in English. The colons in that format are the culture's time separator,
        ' and the word "UTC" is literal; nothing here converts the time.
        A("TU TRANSMISION - ciclo de las {0:HH:mm:ss} UTC", "TU TRANSMISIÓN - ciclo de las {0:HH:mm:ss} UTC", "YOUR TRANSMISSION - cycle at {0:HH:mm:ss} UTC", "DEINE SENDUNG - Zyklus um {0:HH:mm:ss} UTC", "SUA TRANSMISSÃO - ciclo das {0:HH:mm:ss} UTC", "ВАША ПЕРЕДАЧА - цикл {0:HH:mm:ss} UTC", "你的发射 - {0:HH:mm:ss} UTC 周期", "あなたの送信 - {0:HH:mm:ss} UTC のサイクル")
        A("TUNE: transmitiendo tono en {0} Hz. Clic en Tune para detenerlo.", "", "TUNE: transmitting a tone at {0} Hz. Click Tune to stop it.", "TUNE: sende Ton auf {0} Hz. Tune klicken zum Stoppen.", "TUNE: transmitindo tom em {0} Hz. Clique em Tune para parar.", "TUNE: передаётся тон {0} Гц. Нажмите Tune, чтобы остановить.", "TUNE：正在发射 {0} Hz 单音。点击 Tune 停止。", "TUNE：{0} Hz のトーンを送信中。Tune をクリックで停止。")
        A("TX detenida", "", "TX stopped", "TX gestoppt", "TX parada", "Передача остановлена", "发射已停止", "送信停止")
        ' With Codigo "en" and arguments 2 and 5, Tr gives "TX 2/5 done. Waiting for the next
        ' cycle...".
        A("TX {0}/{1} hecha. Esperando el proximo ciclo...", "TX {0}/{1} hecha. Esperando el próximo ciclo...", "TX {0}/{1} done. Waiting for the next cycle...", "TX {0}/{1} erledigt. Warte auf nächsten Zyklus...", "TX {0}/{1} feita. Aguardando o próximo ciclo...", "TX {0}/{1} выполнена. Ожидание следующего цикла...", "已发射 {0}/{1}。等待下一个周期...", "送信 {0}/{1} 完了。次のサイクルを待っています...")
        A("Todavia no hay QSOs en el log.", "Todavía no hay QSOs en el log.", "There are no QSOs in the log yet.", "Noch keine QSOs im Log.", "Ainda não há QSOs no log.", "В журнале пока нет QSO.", "日志中还没有通联。", "ログにはまだ QSO がありません。")
        A("Todavia no hay trafico registrado.", "Todavía no hay tráfico registrado.", "No traffic recorded yet.", "Noch kein Verkehr aufgezeichnet.", "Ainda não há tráfego registrado.", "Трафик пока не записан.", "尚无通信记录。", "まだ通信の記録はありません。")
        A("Todos", "", "All", "Alle", "Todos", "Все", "全部", "すべて")
        A("Trafico con los servidores", "Tráfico con los servidores", "Traffic with the servers", "Verkehr mit den Servern", "Tráfego com os servidores", "Обмен с серверами", "与服务器的通信", "サーバーとの通信")
        A("Transmision cancelada", "Transmisión cancelada", "Transmission cancelled", "Senden abgebrochen", "Transmissão cancelada", "Передача отменена", "发射已取消", "送信を中止しました")
    End Sub

    ''' <summary>
    ''' Fourth section, loaded after Cargar3.
    ''' </summary>
    Private Sub Cargar4()
        A("Transmision", "Transmisión", "Transmission", "Senden", "Transmissão", "Передача", "发射", "送信")
        ' {0} is the number of seconds in the text; the table enforces no timing.
        A("Transmite un tono continuo en la frecuencia TX para ajustar la potencia, el ALC o el acoplador de antena. Clic otra vez para detenerlo (se apaga solo a los {0} s).", "", "Transmits a continuous tone on the TX frequency to adjust power, ALC or the antenna tuner. Click again to stop it (turns off by itself after {0} s).", "Sendet einen Dauerton auf der TX-Frequenz, um Leistung, ALC oder Antennentuner einzustellen. Erneut klicken zum Stoppen (schaltet nach {0} s selbst ab).", "Transmite um tom contínuo na frequência TX para ajustar a potência, o ALC ou o acoplador de antena. Clique de novo para parar (desliga sozinho após {0} s).", "Передаёт непрерывный тон на частоте TX для настройки мощности, ALC или тюнера. Нажмите ещё раз, чтобы остановить (выключится сам через {0} с).", "在发射频率上发射连续单音，用于调整功率、ALC 或天调。再次点击停止（{0} 秒后自动关闭）。", "送信周波数で連続トーンを送信し、出力・ALC・アンテナチューナーを調整します。もう一度クリックで停止（{0} 秒で自動停止）。")
        A("Transmitir", "", "Transmit", "Senden", "Transmitir", "Передать", "发射", "送信")
        A("Tune apagado solo (maximo {0} s)", "Tune apagado solo (máximo {0} s)", "Tune turned off by itself (maximum {0} s)", "Tune automatisch aus (maximal {0} s)", "Tune desligado sozinho (máximo {0} s)", "Tune выключен автоматически (максимум {0} с)", "Tune 已自动关闭（最长 {0} 秒）", "Tune が自動停止しました（最大 {0} 秒）")
        A("Tune detenido", "", "Tune stopped", "Tune gestoppt", "Tune parado", "Tune остановлен", "Tune 已停止", "Tune 停止")
        ' {0} is used twice with two formats: with a date-time at 12:30:15 and 15, the English
        ' result is "UTC 123015: 15 s cycle that started at 12:30:15 UTC". The Chinese and
        ' Japanese cells put the second {0} before {1}.
        A("UTC {0:HHmmss}: ciclo de {1} s que empezo a las {0:HH:mm:ss} UTC", "UTC {0:HHmmss}: ciclo de {1} s que empezó a las {0:HH:mm:ss} UTC", "UTC {0:HHmmss}: {1} s cycle that started at {0:HH:mm:ss} UTC", "UTC {0:HHmmss}: {1}-s-Zyklus, begonnen um {0:HH:mm:ss} UTC", "UTC {0:HHmmss}: ciclo de {1} s que começou às {0:HH:mm:ss} UTC", "UTC {0:HHmmss}: цикл {1} с, начавшийся в {0:HH:mm:ss} UTC", "UTC {0:HHmmss}：{0:HH:mm:ss} UTC 开始的 {1} 秒周期", "UTC {0:HHmmss}：{0:HH:mm:ss} UTC に始まった {1} 秒のサイクル")
        A("Usuario", "", "User", "Benutzer", "Usuário", "Пользователь", "用户名", "ユーザー名")
        A("Velocidad", "", "Baud rate", "Baudrate", "Velocidade", "Скорость", "波特率", "通信速度")
        A("Ver trafico con los servidores...", "Ver tráfico con los servidores...", "View traffic with the servers...", "Verkehr mit den Servern anzeigen...", "Ver tráfego com os servidores...", "Показать обмен с серверами...", "查看与服务器的通信...", "サーバーとの通信を表示...")
        A("algunos QSOs se omitieron (duplicados o fuera de rango)", "", "some QSOs were skipped (duplicates or out of range)", "einige QSOs übersprungen (Duplikate oder außerhalb des Bereichs)", "alguns QSOs foram omitidos (duplicados ou fora do período)", "некоторые QSO пропущены (дубликаты или вне периода)", "部分通联被跳过（重复或超出范围）", "一部の QSO をスキップ（重複または範囲外）")
        A("ciclo no se decodifica", "", "cycle not decoded", "Zyklus wird nicht dekodiert", "ciclo não é decodificado", "цикл не декодируется", "本周期不解码", "このサイクルは解読しません")
        A("clic izq = RX (verde)   clic der = TX (rojo)   Ctrl+clic = ambos", "", "left click = RX (green)   right click = TX (red)   Ctrl+click = both", "links = RX (grün)   rechts = TX (rot)   Strg+Klick = beide", "clique esq. = RX (verde)   dir. = TX (vermelho)   Ctrl+clique = ambos", "левый клик = RX (зелёный)   правый = TX (красный)   Ctrl+клик = оба", "左键 = 接收（绿）   右键 = 发射（红）   Ctrl+点击 = 两者", "左クリック = RX（緑）   右 = TX（赤）   Ctrl+クリック = 両方")
        A("conectado al radio ({0} MHz)", "", "connected to the radio ({0} MHz)", "mit dem Funkgerät verbunden ({0} MHz)", "conectado ao rádio ({0} MHz)", "подключено к трансиверу ({0} МГц)", "已连接电台（{0} MHz）", "無線機に接続（{0} MHz）")
        A("credenciales incorrectas: {0}", "", "wrong credentials: {0}", "falsche Zugangsdaten: {0}", "credenciais incorretas: {0}", "неверные учётные данные: {0}", "凭据错误：{0}", "認証情報が正しくありません：{0}")
        ' A plain {0} prints a number as given: -12 gives "dB -12: signal-to-noise ratio (SNR). "
        ' followed by {1}.
        A("dB {0}: relacion senal/ruido (SNR). {1}", "dB {0}: relación señal/ruido (SNR). {1}", "dB {0}: signal-to-noise ratio (SNR). {1}", "dB {0}: Signal-Rausch-Verhältnis (SNR). {1}", "dB {0}: relação sinal/ruído (SNR). {1}", "dB {0}: отношение сигнал/шум (SNR). {1}", "dB {0}：信噪比（SNR）。{1}", "dB {0}：信号対雑音比（SNR）。{1}")
        ' The Chinese cell consists only of concatenation, with ChrW quote marks around the word.
        A("dale Transmitir", "", "press Transmit", "Senden drücken", "pressione Transmitir", "нажмите «Передать»", "请按" & ChrW(&H201C) & "发射" & ChrW(&H201D), "「送信」を押してください")
        A("error al conectar: {0}", "", "connection error: {0}", "Verbindungsfehler: {0}", "erro ao conectar: {0}", "ошибка подключения: {0}", "连接错误：{0}", "接続エラー：{0}")
        A("error: {0} (queda pendiente)", "", "error: {0} (kept pending)", "Fehler: {0} (bleibt ausstehend)", "erro: {0} (fica pendente)", "ошибка: {0} (отложено)", "错误：{0}（保留待传）", "エラー：{0}（保留）")
        A("error: {0}", "", "error: {0}", "Fehler: {0}", "erro: {0}", "ошибка: {0}", "错误：{0}", "エラー：{0}")
        A("falta cty.dat: sin paises; ver el manual", "falta cty.dat: sin países; ver el manual", "cty.dat missing: no countries; see the manual", "cty.dat fehlt: keine Länder; siehe Handbuch", "falta cty.dat: sem países; veja o manual", "нет cty.dat: без стран; см. руководство", "缺少 cty.dat：无国家信息；请参阅手册", "cty.dat がありません：エンティティ表示なし（マニュアル参照）")
        A("falta la Station Location de TQSL", "", "TQSL Station Location is missing", "TQSL Station Location fehlt", "falta a Station Location do TQSL", "не указана Station Location TQSL", "缺少 TQSL 的 Station Location", "TQSL の Station Location がありません")
        A("grid nuevo", "", "new grid", "neues Grid", "grid novo", "новый квадрат", "新网格", "新グリッド")
        A("grid {0} nuevo: nunca lo has trabajado.", "", "new grid {0}: you have never worked it.", "neues Grid {0}: noch nie gearbeitet.", "grid {0} novo: você nunca o trabalhou.", "новый квадрат {0}: вы его ещё не проводили.", "新网格 {0}：你从未通联过。", "新グリッド {0}：まだ交信したことがありません。")
        A("la estacion DX", "la estación DX", "the DX station", "die DX-Station", "a estação DX", "DX-станция", "DX 电台", "DX 局")
        A("llamada general (CQ) de {0}", "", "general call (CQ) from {0}", "allgemeiner Anruf (CQ) von {0}", "chamada geral (CQ) de {0}", "общий вызов (CQ) от {0}", "{0} 的通用呼叫（CQ）", "{0} の一般呼び出し（CQ）")
        A("mensaje de otro tipo (concurso, texto libre, etc.)", "", "other type of message (contest, free text, etc.)", "andere Nachrichtenart (Contest, Freitext usw.)", "mensagem de outro tipo (concurso, texto livre etc.)", "сообщение другого типа (контест, свободный текст и т. п.)", "其他类型的消息（比赛、自由文本等）", "その他のメッセージ（コンテスト、フリーテキストなど）")
        ' The bare word and the counted "{0} mensajes" row are separate keys.
        A("mensajes", "", "messages", "Nachrichten", "mensagens", "сообщений", "条消息", "件")
        ' Four placeholders, all in the same order in every cell; with "X", "Y", "Z" and -10 the
        ' English text reads "... X closes the QSO with Y (RR73) and at the same time gives Z a
        ' report of -10 dB".
        A("modo DXpedicion: {0} cierra el QSO con {1} (RR73) y al mismo tiempo le da a {2} un reporte de {3} dB", "modo DXpedición: {0} cierra el QSO con {1} (RR73) y al mismo tiempo le da a {2} un reporte de {3} dB", "DXpedition mode: {0} closes the QSO with {1} (RR73) and at the same time gives {2} a report of {3} dB", "DXpedition-Modus: {0} beendet das QSO mit {1} (RR73) und gibt gleichzeitig {2} einen Rapport von {3} dB", "modo DXpedição: {0} fecha o QSO com {1} (RR73) e ao mesmo tempo dá a {2} um reporte de {3} dB", "режим DX-экспедиции: {0} закрывает QSO с {1} (RR73) и одновременно даёт {2} рапорт {3} дБ", "DX 远征模式：{0} 与 {1} 结束通联（RR73），同时给 {2} 信号报告 {3} dB", "DX ペディションモード：{0} が {1} との QSO を終了（RR73）し、同時に {2} へ {3} dB のレポートを送っています")
        ' "ninguna" and "ninguno" are separate keys with their own cells, even though most
        ' translations are identical.
        A("ninguna", "", "none", "keine", "nenhuma", "нет", "无", "なし")
        A("ninguno", "", "none", "keiner", "nenhum", "нет", "无", "なし")
        A("no hay puertos COM", "", "no COM ports", "keine COM-Ports", "não há portas COM", "нет COM-портов", "没有 COM 端口", "COM ポートがありません")
        A("no se encontro tqsl.exe (revisa Configurar > Servicios de log)", "no se encontró tqsl.exe (revisa Configurar > Servicios de log)", "tqsl.exe not found (check Settings > Log services)", "tqsl.exe nicht gefunden (Einstellungen > Log-Dienste prüfen)", "tqsl.exe não encontrado (verifique Configurar > Serviços de log)", "tqsl.exe не найден (проверьте Настройки > Сервисы журнала)", "找不到 tqsl.exe（请检查 设置 > 日志服务）", "tqsl.exe が見つかりません（設定 > ログサービス を確認）")
        A("no se pudo conectar con LoTW", "", "could not connect to LoTW", "keine Verbindung zu LoTW", "não foi possível conectar ao LoTW", "не удалось подключиться к LoTW", "无法连接 LoTW", "LoTW に接続できません")
        A("nuevo en banda", "", "new on band", "neu auf dem Band", "novo na banda", "новая на диапазоне", "本波段新", "バンドで新")
        A("nunca has hecho QSO con {0}.", "", "you have never had a QSO with {0}.", "noch nie ein QSO mit {0}.", "você nunca fez QSO com {0}.", "у вас ещё не было QSO с {0}.", "你从未与 {0} 通联过。", "{0} とはまだ QSO したことがありません。")
        A("operacion cancelada por TQSL", "operación cancelada por TQSL", "operation cancelled by TQSL", "Vorgang von TQSL abgebrochen", "operação cancelada pelo TQSL", "операция отменена TQSL", "操作被 TQSL 取消", "TQSL により操作が中止されました")
        A("pais ya trabajado, pero es nuevo en esta banda.", "país ya trabajado, pero es nuevo en esta banda.", "country already worked, but new on this band.", "Land schon gearbeitet, aber neu auf diesem Band.", "país já trabalhado, mas é novo nesta banda.", "страна уже проведена, но новая на этом диапазоне.", "该国家已通联过，但在本波段是新的。", "交信済みのエンティティですが、このバンドでは新規です。")
        ' Accented Spanish cell ("cerró").
        A("rigctld se cerro: {0}", "rigctld se cerró: {0}", "rigctld closed: {0}", "rigctld wurde beendet: {0}", "o rigctld fechou: {0}", "rigctld закрылся: {0}", "rigctld 已关闭：{0}", "rigctld が終了しました：{0}")
        A("rumbo", "", "bearing", "Richtung", "rumo", "азимут", "方位", "方位")
        A("sin CAT", "", "no CAT", "ohne CAT", "sem CAT", "без CAT", "无 CAT", "CAT なし")
        A("sin conexion (queda pendiente)", "sin conexión (queda pendiente)", "no connection (kept pending)", "keine Verbindung (bleibt ausstehend)", "sem conexão (fica pendente)", "нет соединения (отложено)", "无连接（保留待传）", "接続なし（保留）")
        A("subido", "", "uploaded", "hochgeladen", "enviado", "загружено", "已上传", "アップロード済み")
        ' {0} receives the count as passed, without formatting.
        A("subiendo el log completo ({0} QSOs)...", "", "uploading the full log ({0} QSOs)...", "vollständiges Log wird hochgeladen ({0} QSOs)...", "enviando o log completo ({0} QSOs)...", "загрузка всего журнала ({0} QSO)...", "正在上传完整日志（{0} 个通联）...", "ログ全体をアップロード中（{0} QSO）...")
        A("subiendo {0} pendientes...", "", "uploading {0} pending...", "{0} ausstehende werden hochgeladen...", "enviando {0} pendentes...", "загрузка {0} отложенных...", "正在上传 {0} 个待传项...", "保留中の {0} 件をアップロード中...")
        A("texto libre", "", "free text", "Freitext", "texto livre", "свободный текст", "自由文本", "フリーテキスト")
        A("u otra:", "", "or other:", "oder andere:", "ou outra:", "или другая:", "或其他：", "または：")
        A("ya estaba subido", "", "already uploaded", "bereits hochgeladen", "já estava enviado", "уже был загружен", "已上传过", "アップロード済みでした")
        A("ya firmados antes o fuera del rango de fechas", "", "already signed before or outside the date range", "bereits signiert oder außerhalb des Datumsbereichs", "já assinados antes ou fora do período", "уже подписаны ранее или вне диапазона дат", "之前已签名或超出日期范围", "署名済みまたは日付範囲外")
        A("ya trabajaste a {0} en esta banda.", "", "you already worked {0} on this band.", "du hast {0} auf diesem Band schon gearbeitet.", "você já trabalhou {0} nesta banda.", "вы уже проводили {0} на этом диапазоне.", "你已在本波段与 {0} 通联过。", "{0} とはこのバンドで交信済みです。")
        A("ya trabajaste a {0}, pero en otra banda.", "", "you already worked {0}, but on another band.", "du hast {0} schon gearbeitet, aber auf einem anderen Band.", "você já trabalhou {0}, mas em outra banda.", "вы уже проводили {0}, но на другом диапазоне.", "你与 {0} 通联过，但在其他波段。", "{0} とは交信済みですが、別のバンドです。")
        ' In Chinese and Japanese the count word follows {0}.
        A("{0} con error", "", "{0} with error", "{0} mit Fehler", "{0} com erro", "{0} с ошибкой", "{0} 条有错误", "{0} 件エラー")
        ' The message-description rows from here on each take their callsigns and numbers by
        ' index.
        A("{0} confirma (R) el reporte de {1} y le da {2} dB", "", "{0} confirms (R) the report from {1} and gives {2} dB", "{0} bestätigt (R) den Rapport von {1} und gibt {2} dB", "{0} confirma (R) o reporte de {1} e dá {2} dB", "{0} подтверждает (R) рапорт {1} и даёт {2} дБ", "{0} 确认（R）{1} 的报告，并给出 {2} dB", "{0} が {1} のレポートを確認（R）し、{2} dB を送っています")
        A("{0} confirma que recibio todo (RRR)", "{0} confirma que recibió todo (RRR)", "{0} confirms everything was received (RRR)", "{0} bestätigt, alles erhalten zu haben (RRR)", "{0} confirma que recebeu tudo (RRR)", "{0} подтверждает, что всё принято (RRR)", "{0} 确认全部收到（RRR）", "{0} がすべて受信したことを確認（RRR）")
        A("{0} confirma todo y cierra el QSO con {1} (RR73)", "", "{0} confirms everything and closes the QSO with {1} (RR73)", "{0} bestätigt alles und beendet das QSO mit {1} (RR73)", "{0} confirma tudo e fecha o QSO com {1} (RR73)", "{0} подтверждает всё и закрывает QSO с {1} (RR73)", "{0} 确认全部并结束与 {1} 的通联（RR73）", "{0} がすべて確認し {1} との QSO を終了（RR73）")
        ' With "X", "Y" and "EK70", the English text is "X answers Y and gives the grid EK70".
        A("{0} le contesta a {1} y le da su grid {2}", "", "{0} answers {1} and gives the grid {2}", "{0} antwortet {1} und nennt das Grid {2}", "{0} responde a {1} e dá seu grid {2}", "{0} отвечает {1} и сообщает локатор {2}", "{0} 回复 {1} 并给出网格 {2}", "{0} が {1} に応答し、グリッド {2} を送っています")
        A("{0} le da a {1} un reporte de {2} dB", "", "{0} gives {1} a report of {2} dB", "{0} gibt {1} einen Rapport von {2} dB", "{0} dá a {1} um reporte de {2} dB", "{0} даёт {1} рапорт {2} дБ", "{0} 给 {1} 信号报告 {2} dB", "{0} が {1} に {2} dB のレポートを送っています")
        A("{0} llama a {1}", "", "{0} calls {1}", "{0} ruft {1}", "{0} chama {1}", "{0} вызывает {1}", "{0} 呼叫 {1}", "{0} が {1} を呼んでいます")
        A("{0} mensajes", "", "{0} messages", "{0} Nachrichten", "{0} mensagens", "{0} сообщений", "{0} 条消息", "{0} 件")
        A("{0} pendientes, pero faltan las credenciales (Configurar > Servicios de log)", "", "{0} pending, but credentials are missing (Settings > Log services)", "{0} ausstehend, aber Zugangsdaten fehlen (Einstellungen > Log-Dienste)", "{0} pendentes, mas faltam as credenciais (Configurar > Serviços de log)", "{0} отложено, но нет учётных данных (Настройки > Сервисы журнала)", "{0} 个待传，但缺少凭据（设置 > 日志服务）", "保留 {0} 件、認証情報がありません（設定 > ログサービス）")
        ' Two placeholders, used in the same order in all cells.
        A("{0} se despide de {1} (73): QSO terminado", "", "{0} says goodbye to {1} (73): QSO finished", "{0} verabschiedet sich von {1} (73): QSO beendet", "{0} despede-se de {1} (73): QSO terminado", "{0} прощается с {1} (73): QSO завершено", "{0} 向 {1} 道别（73）：通联完成", "{0} が {1} に挨拶（73）：QSO 終了")
    End Sub

    ''' <summary>
    ''' Fifth section, only four rows.
    ''' </summary>
    Private Sub Cargar5()
        ' Accented Spanish cell ("siguió", "volvió").
        A("{0} siguio con otra estacion o volvio a llamar CQ.", "{0} siguió con otra estación o volvió a llamar CQ.", "{0} went on with another station or called CQ again.", "{0} arbeitet mit einer anderen Station weiter oder ruft wieder CQ.", "{0} seguiu com outra estação ou voltou a chamar CQ.", "{0} перешёл к другой станции или снова зовёт CQ.", "{0} 已转向其他电台或重新呼叫 CQ。", "{0} は別の局に移ったか、再び CQ を出しています。")
        A("{0} ya estaba en el log: subiendolo a {1}...", "{0} ya estaba en el log: subiéndolo a {1}...", "{0} was already in the log: uploading it to {1}...", "{0} war schon im Log: wird zu {1} hochgeladen...", "{0} já estava no log: enviando para {1}...", "{0} уже был в журнале: загрузка в {1}...", "{0} 已在日志中：正在上传到 {1}...", "{0} はすでにログにあります：{1} へアップロード中...")
        ' Four placeholders, with the service name first and three counts after it.
        A("{0}: log completo -> subidos {1}, ya estaban {2}, errores {3}", "", "{0}: full log -> uploaded {1}, already there {2}, errors {3}", "{0}: vollständiges Log -> hochgeladen {1}, schon vorhanden {2}, Fehler {3}", "{0}: log completo -> enviados {1}, já estavam {2}, erros {3}", "{0}: весь журнал -> загружено {1}, уже было {2}, ошибок {3}", "{0}：完整日志 -> 已上传 {1}，已存在 {2}，错误 {3}", "{0}：ログ全体 -> アップロード {1}、既存 {2}、エラー {3}")
        A("{0}: pendientes -> subidos {1}, ya estaban {2}, siguen pendientes {3}", "", "{0}: pending -> uploaded {1}, already there {2}, still pending {3}", "{0}: ausstehend -> hochgeladen {1}, schon vorhanden {2}, noch ausstehend {3}", "{0}: pendentes -> enviados {1}, já estavam {2}, continuam pendentes {3}", "{0}: отложенные -> загружено {1}, уже было {2}, осталось {3}", "{0}：待传 -> 已上传 {1}，已存在 {2}，仍待传 {3}", "{0}：保留分 -> アップロード {1}、既存 {2}、残り {3}")
        ' Combines an accented Spanish cell ("mandó") with ChrW quote marks in the Chinese cell.
        A("{0}: probablemente mando RR73 y no lo copiaste. 'Log QSO' si quieres registrarlo.",
"{0}: probablemente mandó RR73 y no lo copiaste. 'Log QSO' si quieres registrarlo.",
"{0}: probably sent RR73 and you did not copy it. 'Log QSO' if you want to log it.",
"{0}: hat wahrscheinlich RR73 gesendet und du hast es nicht empfangen. 'QSO loggen', um es zu speichern.",
"{0}: provavelmente mandou RR73 e você não copiou. 'Log QSO' se quiser registrá-lo.",
"{0}: вероятно, передал RR73, а вы не приняли. «Запись QSO», чтобы записать.",
"{0}：可能已发送 RR73 但你未收到。如需记录请点" & ChrW(&H201C) & "记录 QSO" & ChrW(&H201D) & "。",
"{0}：RR73 を送ったのに受信できなかった可能性があります。記録するには「QSO 記録」。")
    End Sub

    ''' <summary>
    ''' Sixth section; it runs after Cargar5.
    ''' </summary>
    Private Sub Cargar6()
        ' {0} receives the count as passed.
        A("{0} QSOs sin subir", "", "{0} QSOs not uploaded", "{0} QSOs nicht hochgeladen", "{0} QSOs não enviados", "{0} QSO не загружено", "{0} 个通联未上传", "未アップロード {0} QSO")
        ' As with the earlier rows of this kind, the key and the Spanish cell differ in the
        ' program name, so callers must use the key form.
        A("Clic para subirlos ahora. Seldetec los reintenta solo cada 10 minutos.", "Clic para subirlos ahora. Pakö los reintenta solo cada 10 minutos.", "Click to upload them now. Pakö retries automatically every 10 minutes.", "Klicken, um sie jetzt hochzuladen. Pakö versucht es alle 10 Minuten automatisch.", "Clique para enviá-los agora. O Pakö tenta de novo sozinho a cada 10 minutos.", "Нажмите, чтобы загрузить сейчас. Pakö повторяет попытку каждые 10 минут.", "点击立即上传。Pakö 每 10 分钟自动重试。", "クリックで今すぐアップロード。Pakö は 10 分ごとに自動で再試行します。")
    End Sub

    ''' <summary>
    ''' Seventh section, with the JTTY mode's rows.
    ''' </summary>
    Private Sub Cargar7()
        A("JTTY: escuchando", "", "JTTY: listening", "JTTY: Empfang", "JTTY: escutando", "JTTY: приём", "JTTY：接收中", "JTTY：受信中")
        A("Probar recepcion JTTY (sin radio)", "Probar recepción JTTY (sin radio)", "Test JTTY reception (no radio)", "JTTY-Empfang testen (ohne Funkgerät)", "Testar recepção JTTY (sem rádio)", "Проверить приём JTTY (без радио)", "测试 JTTY 接收（无需电台）", "JTTY 受信テスト（無線機なし）")
        A("Elige el modo JTTY y presiona Escuchar antes de hacer la prueba.", "", "Select JTTY mode and press Listen before running the test.", "Vor dem Test den Modus JTTY wählen und Empfang starten.", "Escolha o modo JTTY e pressione Escutar antes de fazer o teste.", "Перед проверкой выберите режим JTTY и включите приём.", "测试前请选择 JTTY 模式并开始接收。", "テストの前に JTTY モードを選び、受信を開始してください。")
        ' With Codigo "en" and arguments "TEST" and 1000.0, Tr gives "JTTY test: in a few seconds
        ' 'TEST' should appear at 1000 Hz".
        A("Prueba JTTY: en unos segundos debe aparecer '{0}' en {1:F0} Hz", "", "JTTY test: in a few seconds '{0}' should appear at {1:F0} Hz", "JTTY-Test: In einigen Sekunden sollte '{0}' bei {1:F0} Hz erscheinen", "Teste JTTY: em alguns segundos deve aparecer '{0}' em {1:F0} Hz", "Проверка JTTY: через несколько секунд должно появиться '{0}' на {1:F0} Гц", "JTTY 测试：几秒后应在 {1:F0} Hz 出现 '{0}'", "JTTY テスト：数秒後に {1:F0} Hz に '{0}' が表示されるはずです")
        A("TU TRANSMISION en JTTY a las {0:HH:mm:ss} UTC", "TU TRANSMISIÓN en JTTY a las {0:HH:mm:ss} UTC", "YOUR JTTY TRANSMISSION at {0:HH:mm:ss} UTC", "DEINE JTTY-SENDUNG um {0:HH:mm:ss} UTC", "SUA TRANSMISSÃO em JTTY às {0:HH:mm:ss} UTC", "ВАША ПЕРЕДАЧА JTTY в {0:HH:mm:ss} UTC", "你的 JTTY 发射，{0:HH:mm:ss} UTC", "あなたの JTTY 送信 {0:HH:mm:ss} UTC")
        A("Mensaje JTTY recibido a las {0:HH:mm:ss} UTC", "", "JTTY message received at {0:HH:mm:ss} UTC", "JTTY-Nachricht empfangen um {0:HH:mm:ss} UTC", "Mensagem JTTY recebida às {0:HH:mm:ss} UTC", "Сообщение JTTY принято в {0:HH:mm:ss} UTC", "{0:HH:mm:ss} UTC 收到的 JTTY 消息", "{0:HH:mm:ss} UTC に受信した JTTY メッセージ")
        A("Mensaje completo (llego la marca de fin).", "Mensaje completo (llegó la marca de fin).", "Complete message (the end mark was received).", "Vollständige Nachricht (Endmarke empfangen).", "Mensagem completa (chegou a marca de fim).", "Сообщение полное (получена метка конца).", "消息完整（已收到结束标记）。", "メッセージ完了（終了マークを受信）。")
        A("Mensaje en curso o cortado: el texto puede seguir creciendo.", "", "Message in progress or cut off: the text may keep growing.", "Nachricht läuft noch oder ist abgebrochen: Der Text kann noch wachsen.", "Mensagem em andamento ou cortada: o texto pode continuar crescendo.", "Сообщение ещё идёт или оборвалось: текст может продолжиться.", "消息仍在接收或已中断：文字可能继续增加。", "受信中または途切れたメッセージ：文字が増える場合があります。")
        A("QSO en JTTY con {0} guardado en el log local (los servicios en linea aun no aceptan JTTY)", "QSO en JTTY con {0} guardado en el log local (los servicios en línea aún no aceptan JTTY)", "JTTY QSO with {0} saved in the local log (online services do not accept JTTY yet)", "JTTY-QSO mit {0} im lokalen Log gespeichert (Online-Dienste akzeptieren JTTY noch nicht)", "QSO em JTTY com {0} salvo no log local (os serviços online ainda não aceitam JTTY)", "JTTY QSO с {0} сохранено в локальном журнале (онлайн-сервисы пока не принимают JTTY)", "与 {0} 的 JTTY 通联已保存到本地日志（在线服务尚不接受 JTTY）", "{0} との JTTY QSO をローカルログに保存しました（オンラインサービスは JTTY 未対応）")
        A("Mensaje (Enter = transmitir ya)", "", "Message (Enter = transmit now)", "Nachricht (Enter = sofort senden)", "Mensagem (Enter = transmitir já)", "Сообщение (Enter = передать сразу)", "消息（回车 = 立即发射）", "メッセージ（Enter = すぐ送信）")
        A("JTTY: escribe y presiona Enter, o usa F1 a F4. Doble clic en un mensaje para contestar.", "", "JTTY: type and press Enter, or use F1 to F4. Double-click a message to answer.", "JTTY: Text eingeben und Enter drücken oder F1 bis F4 benutzen. Doppelklick auf eine Nachricht zum Antworten.", "JTTY: escreva e pressione Enter, ou use F1 a F4. Clique duplo em uma mensagem para responder.", "JTTY: введите текст и нажмите Enter или используйте F1–F4. Двойной щелчок по сообщению — ответить.", "JTTY：输入后按回车，或使用 F1 至 F4。双击消息即可回答。", "JTTY：入力して Enter、または F1～F4。メッセージをダブルクリックで応答。")
        ' The Spanish cell is empty, so Spanish users see the key itself.
        A("No se encuentra jtty_seldetec.dll junto a Seldetec.exe.", "", "jtty_seldetec.dll was not found next to Seldetec.exe.", "jtty_seldetec.dll wurde neben Seldetec.exe nicht gefunden.", "jtty_seldetec.dll não foi encontrado junto ao Seldetec.exe.", "Файл jtty_seldetec.dll не найден рядом с Seldetec.exe.", "在 Seldetec.exe 旁边找不到 jtty_seldetec.dll。", "Seldetec.exe と同じフォルダーに jtty_seldetec.dll がありません。")
        ' The Spanish cell is empty, so Spanish users see the key text, while every other language
        ' uses its own cell.
        A("jtty_seldetec.dll es de 64 bits: compila Seldetec para x64.", "", "jtty_seldetec.dll is 64-bit: Pakö must run as a 64-bit (x64) program.", "jtty_seldetec.dll ist 64-Bit: Pakö muss als 64-Bit-Programm (x64) laufen.", "jtty_seldetec.dll é de 64 bits: o Pakö precisa rodar em 64 bits (x64).", "jtty_seldetec.dll — 64-разрядная: Pakö должен работать как 64-разрядная программа (x64).", "jtty_seldetec.dll 是 64 位的：Pakö 必须以 64 位（x64）运行。", "jtty_seldetec.dll は 64 ビットです：Pakö を 64 ビット（x64）で実行してください。")
        A("No se puede usar JTTY: {0}", "", "JTTY cannot be used: {0}", "JTTY kann nicht benutzt werden: {0}", "Não é possível usar JTTY: {0}", "Невозможно использовать JTTY: {0}", "无法使用 JTTY：{0}", "JTTY を使用できません：{0}")
        A("JTTY: el decodificador se detuvo ({0})", "", "JTTY: the decoder stopped ({0})", "JTTY: Der Decoder wurde angehalten ({0})", "JTTY: o decodificador parou ({0})", "JTTY: декодер остановился ({0})", "JTTY：解码器已停止（{0}）", "JTTY：デコーダーが停止しました（{0}）")
        A("No veo un indicativo en ese mensaje: escribe tu respuesta y presiona Enter.", "", "No callsign found in that message: type your answer and press Enter.", "Kein Rufzeichen in dieser Nachricht gefunden: Antwort eingeben und Enter drücken.", "Não vejo um indicativo nessa mensagem: escreva sua resposta e pressione Enter.", "В этом сообщении не найден позывной: введите ответ и нажмите Enter.", "该消息中没有找到呼号：请输入你的回答并按回车。", "このメッセージにコールサインが見つかりません：返事を入力して Enter を押してください。")
        A("Listo para {0}: presiona Enter para transmitir.", "", "Ready for {0}: press Enter to transmit.", "Bereit für {0}: Enter drücken zum Senden.", "Pronto para {0}: pressione Enter para transmitir.", "Готово для {0}: нажмите Enter для передачи.", "已为 {0} 准备好：按回车发射。", "{0} 宛の準備完了：Enter で送信。")
        A("Llamar", "", "Call", "Anruf", "Chamar", "Вызов", "呼叫", "呼出")
        A("Primero doble clic en un mensaje de la estacion (o escribe el mensaje a mano).", "Primero doble clic en un mensaje de la estación (o escribe el mensaje a mano).", "First double-click a message from the station (or type the message by hand).", "Zuerst auf eine Nachricht der Station doppelklicken (oder die Nachricht von Hand eingeben).", "Primeiro dê um clique duplo em uma mensagem da estação (ou escreva a mensagem à mão).", "Сначала дважды щёлкните по сообщению станции (или введите сообщение вручную).", "请先双击该电台的一条消息（或手动输入消息）。", "まず相手局のメッセージをダブルクリックしてください（または手入力）。")
        A("Ya hay una transmision en curso (Esc o 'Cancelar TX' para cortarla).", "Ya hay una transmisión en curso (Esc o 'Cancelar TX' para cortarla).", "A transmission is already in progress (Esc or 'Cancel TX' to stop it).", "Es läuft bereits eine Sendung (Esc oder 'TX abbrechen' zum Stoppen).", "Já há uma transmissão em andamento (Esc ou 'Cancelar TX' para interromper).", "Передача уже идёт (Esc или 'Отмена TX', чтобы прервать).", "已有发射正在进行（按 Esc 或「取消发射」中止）。", "すでに送信中です（Esc または「送信中止」で停止）。")
        ' {0} is the character limit quoted in the text; this row checks no length.
        A("Ese texto no se puede enviar en JTTY (maximo {0} caracteres).", "Ese texto no se puede enviar en JTTY (máximo {0} caracteres).", "That text cannot be sent in JTTY (maximum {0} characters).", "Dieser Text kann in JTTY nicht gesendet werden (höchstens {0} Zeichen).", "Esse texto não pode ser enviado em JTTY (máximo {0} caracteres).", "Этот текст нельзя передать в JTTY (не более {0} знаков).", "该文字无法用 JTTY 发送（最多 {0} 个字符）。", "このテキストは JTTY で送信できません（最大 {0} 文字）。")
        A("TX terminada. Escuchando...", "", "TX finished. Listening...", "Sendung beendet. Empfang...", "TX terminada. Escutando...", "Передача окончена. Приём...", "发射结束。接收中...", "送信終了。受信中...")
        ' The placeholder follows the letter F directly, so argument 3 gives "F3".
        A("Clic o tecla F{0}: transmite este mensaje al momento.", "", "Click or F{0} key: transmits this message right away.", "Klick oder Taste F{0}: sendet diese Nachricht sofort.", "Clique ou tecla F{0}: transmite esta mensagem na hora.", "Щелчок или клавиша F{0}: сразу передаёт это сообщение.", "单击或按 F{0} 键：立即发射此消息。", "クリックまたは F{0} キー：このメッセージをすぐ送信。")
    End Sub

    ''' <summary>
    ''' Eighth section, loaded after Cargar7.
    ''' </summary>
    Private Sub Cargar8()
        ' The %M, %H and similar markers are not String.Format placeholders; with no braces in the
        ' text they pass through Tr unchanged.
        A("AYUDA_MACROS",
"Variables:  %M mi indicativo   %H su indicativo   %G mi grid   %N número de serie
%E intercambio   %Q siguiente estación en cola
%L (no se transmite) registra el QSO en el log al enviar la macro.
Las frases de concurso (CQ, indicativo, TU, AGN?, 599 + grid o número) ocupan 1 trama
de 1.9 s. El texto libre ocupa 1 trama por cada 5 letras.
Deja el texto vacío para desactivar una tecla.",
"Variables:  %M my call   %H his/her call   %G my grid   %N serial number
%E exchange   %Q next station in the queue
%L (not transmitted) logs the QSO when the macro is sent.
Contest phrases (CQ, callsign, TU, AGN?, 599 + grid or number) take 1 frame
of 1.9 s. Free text takes 1 frame per 5 characters.
Leave the text empty to disable a key.",
"Variablen:  %M mein Rufzeichen   %H sein/ihr Rufzeichen   %G mein Locator   %N laufende Nummer
%E Austausch   %Q nächste Station in der Warteschlange
%L (wird nicht gesendet) trägt das QSO beim Senden des Makros ins Log ein.
Contest-Phrasen (CQ, Rufzeichen, TU, AGN?, 599 + Locator oder Nummer) belegen 1 Rahmen
von 1,9 s. Freier Text belegt 1 Rahmen je 5 Zeichen.
Text leer lassen, um eine Taste zu deaktivieren.",
"Variáveis:  %M meu indicativo   %H indicativo dele/dela   %G meu grid   %N número de série
%E intercâmbio   %Q próxima estação na fila
%L (não é transmitido) registra o QSO no log ao enviar a macro.
As frases de concurso (CQ, indicativo, TU, AGN?, 599 + grid ou número) ocupam 1 quadro
de 1,9 s. O texto livre ocupa 1 quadro a cada 5 letras.
Deixe o texto vazio para desativar uma tecla.",
"Переменные:  %M мой позывной   %H позывной корреспондента   %G мой локатор   %N порядковый номер
%E контрольный обмен   %Q следующая станция в очереди
%L (не передаётся) записывает QSO в журнал при отправке макроса.
Контестовые фразы (CQ, позывной, TU, AGN?, 599 + локатор или номер) занимают 1 кадр
длительностью 1,9 с. Свободный текст занимает 1 кадр на каждые 5 знаков.
Оставьте текст пустым, чтобы отключить клавишу.",
"变量：%M 我的呼号   %H 对方呼号   %G 我的网格   %N 序号
%E 交换内容   %Q 队列中的下一个电台
%L（不发射）发送该宏时把通联记入日志。
比赛用语（CQ、呼号、TU、AGN?、599 + 网格或数字）占 1 帧（1.9 秒）。
自由文本每 5 个字符占 1 帧。
文本留空即可停用该按键。",
"変数：%M 自局コール   %H 相手局コール   %G 自局グリッド   %N シリアル番号
%E 交換内容   %Q キューの次の局
%L（送信されません）マクロ送信時に QSO をログに記録します。
コンテスト用の定型句（CQ、コールサイン、TU、AGN?、599 + グリッドまたは番号）は 1 フレーム（1.9 秒）。
自由文は 5 文字ごとに 1 フレームです。
テキストを空にするとそのキーは無効になります。")
        A("CQ auto cada", "", "Auto CQ every", "Auto-CQ alle", "CQ auto a cada", "Авто CQ каждые", "自动 CQ 间隔", "自動 CQ 間隔")
        ' {0} receives the number of calls as passed.
        A("CQ automatico detenido despues de {0} llamadas.", "CQ automático detenido después de {0} llamadas.", "Auto CQ stopped after {0} calls.", "Auto-CQ nach {0} Rufen angehalten.", "CQ automático parado após {0} chamadas.", "Авто CQ остановлен после {0} вызовов.", "自动 CQ 在 {0} 次呼叫后停止。", "自動 CQ は {0} 回の呼出後に停止しました。")
        A("CQ automatico detenido.", "CQ automático detenido.", "Auto CQ stopped.", "Auto-CQ angehalten.", "CQ automático parado.", "Авто CQ остановлен.", "自动 CQ 已停止。", "自動 CQ を停止しました。")
        ' {0} is the remaining seconds, printed without a format specifier.
        A("CQ automatico: siguiente llamada en {0} s (Esc para detenerlo)", "CQ automático: siguiente llamada en {0} s (Esc para detenerlo)", "Auto CQ: next call in {0} s (Esc to stop)", "Auto-CQ: nächster Ruf in {0} s (Esc zum Anhalten)", "CQ automático: próxima chamada em {0} s (Esc para parar)", "Авто CQ: следующий вызов через {0} с (Esc — остановить)", "自动 CQ：{0} 秒后再次呼叫（按 Esc 停止）", "自動 CQ：次の呼出まで {0} 秒（Esc で停止）")
        ' "%E" is literal text in every cell.
        A("Intercambio (%E)", "", "Exchange (%E)", "Austausch (%E)", "Intercâmbio (%E)", "Контрольный обмен (%E)", "交换内容 (%E)", "交換内容 (%E)")
        ' Differs from the Cargar7 row that ends in "F1 a F4"; both rows exist, and the caller
        ' chooses by key.
        A("JTTY: escribe y presiona Enter, o usa F1 a F8 (con Shift: banco 2). Doble clic en un mensaje para contestar.", "", "JTTY: type and press Enter, or use F1 to F8 (with Shift: bank 2). Double-click a message to answer.", "JTTY: Text eingeben und Enter drücken oder F1 bis F8 benutzen (mit Shift: Bank 2). Doppelklick auf eine Nachricht zum Antworten.", "JTTY: escreva e pressione Enter, ou use F1 a F8 (com Shift: banco 2). Clique duplo em uma mensagem para responder.", "JTTY: введите текст и нажмите Enter или используйте F1–F8 (с Shift: банк 2). Двойной щелчок по сообщению — ответить.", "JTTY：输入后按回车，或使用 F1 至 F8（按住 Shift：第 2 组）。双击消息即可回答。", "JTTY：入力して Enter、または F1～F8（Shift でバンク 2）。メッセージをダブルクリックで応答。")
        A("Macros de JTTY", "", "JTTY macros", "JTTY-Makros", "Macros de JTTY", "Макросы JTTY", "JTTY 宏", "JTTY マクロ")
        A("Macros...", "", "Macros...", "Makros...", "Macros...", "Макросы...", "宏...", "マクロ...")
        A("Muestra el banco 2 de macros (con el teclado: Shift+F1 a F8).", "", "Shows macro bank 2 (on the keyboard: Shift+F1 to F8).", "Zeigt Makro-Bank 2 (auf der Tastatur: Shift+F1 bis F8).", "Mostra o banco 2 de macros (no teclado: Shift+F1 a F8).", "Показывает банк макросов 2 (с клавиатуры: Shift+F1–F8).", "显示第 2 组宏（键盘：Shift+F1 至 F8）。", "マクロのバンク 2 を表示（キーボード：Shift+F1～F8）。")
        A("No hay ninguna estacion en cola para atender.", "No hay ninguna estación en cola para atender.", "There is no station waiting in the queue.", "Es wartet keine Station in der Warteschlange.", "Não há nenhuma estação na fila para atender.", "В очереди нет ожидающих станций.", "队列中没有等待的电台。", "キューで待っている局はありません。")
        A("Nombre", "", "Name", "Name", "Nome", "Название", "名称", "名前")
        ' A plain sentence without placeholders.
        A("Repite F1 dejando ese tiempo de escucha entre llamadas, hasta que alguien te conteste o presiones Esc.", "", "Repeats F1 leaving that listening time between calls, until someone answers or you press Esc.", "Wiederholt F1 mit dieser Hörpause zwischen den Rufen, bis jemand antwortet oder du Esc drückst.", "Repete F1 deixando esse tempo de escuta entre as chamadas, até alguém responder ou você pressionar Esc.", "Повторяет F1 с такой паузой на приём между вызовами, пока кто-нибудь не ответит или вы не нажмёте Esc.", "重复发送 F1，每次呼叫之间留出这段接收时间，直到有人回答或你按下 Esc。", "呼出の間にこの受信時間を空けて F1 を繰り返します。応答があるか Esc を押すまで続きます。")
        A("Restaurar originales", "", "Restore defaults", "Standard wiederherstellen", "Restaurar originais", "Восстановить исходные", "恢复默认", "初期値に戻す")
        A("Serie", "", "Serial", "Lfd. Nr.", "Série", "Номер", "序号", "番号")
        ' {0} receives the next item's text as passed.
        A("Sigue: {0}", "", "Next: {0}", "Nächste: {0}", "Próxima: {0}", "Далее: {0}", "下一个：{0}", "次：{0}")
        A("Tecla", "", "Key", "Taste", "Tecla", "Клавиша", "按键", "キー")
        A("Texto que se transmite", "", "Text that is transmitted", "Gesendeter Text", "Texto que é transmitido", "Передаваемый текст", "发射的文本", "送信するテキスト")
        ' {0} receives the callsign as passed.
        A("{0} te llama: F2 para darle el intercambio.", "", "{0} is calling you: F2 to send the exchange.", "{0} ruft dich: F2 sendet den Austausch.", "{0} está chamando você: F2 para enviar o intercâmbio.", "{0} вызывает вас: F2 — передать контрольный обмен.", "{0} 正在呼叫你：按 F2 发送交换内容。", "{0} が呼んでいます：F2 で交換内容を送信。")
    End Sub

    ''' <summary>
    ''' Last section; its rows would override equal keys from all earlier sections.
    ''' </summary>
    Private Sub Cargar9()
        ' Plain labels from here on, each with every language filled except Spanish, which falls
        ' back to the key.
        A("Modo del radio", "", "Radio mode", "Betriebsart des Funkgeräts", "Modo do rádio", "Режим радиостанции", "电台模式", "無線機のモード")
        A("DATA (USB de datos, PKTUSB)", "", "DATA (data USB, PKTUSB)", "DATA (Daten-USB, PKTUSB)", "DATA (USB de dados, PKTUSB)", "DATA (цифровой USB, PKTUSB)", "DATA（数据 USB，PKTUSB）", "DATA（データ USB、PKTUSB）")
        A("No cambiar el modo", "", "Do not change the mode", "Betriebsart nicht ändern", "Não mudar o modo", "Не менять режим", "不改变模式", "モードを変更しない")
        ' Symbolic key whose cells are single-line literals, so the text contains no line breaks.
        A("PTT_CAT_SIN_RADIO",
"El PTT está configurado por CAT, pero el radio no está conectado. Conéctalo en Configurar > Radio (CAT), o elige otra forma de PTT en Configurar > Puerto PTT.",
"PTT is set to CAT, but the radio is not connected. Connect it in Settings > Radio (CAT), or choose another PTT method in Settings > PTT port.",
"PTT ist auf CAT eingestellt, aber das Funkgerät ist nicht verbunden. Verbinde es unter Einstellungen > Funkgerät (CAT) oder wähle eine andere PTT-Methode unter Einstellungen > PTT-Port.",
"O PTT está configurado por CAT, mas o rádio não está conectado. Conecte-o em Configurar > Rádio (CAT), ou escolha outra forma de PTT em Configurar > Porta PTT.",
"PTT настроен через CAT, но радиостанция не подключена. Подключите её в Настройки > Радио (CAT) или выберите другой способ PTT в Настройки > Порт PTT.",
"PTT 设置为通过 CAT 控制，但电台未连接。请在 设置 > 电台 (CAT) 中连接，或在 设置 > PTT 端口 中选择其他 PTT 方式。",
"PTT は CAT 経由に設定されていますが、無線機が接続されていません。設定 > 無線機 (CAT) で接続するか、設定 > PTT ポート で別の PTT 方式を選んでください。")
    End Sub

End Module
End Namespace
