/*
 * Holds a fixed table that maps one-byte result codes to readable error texts, some written in
 * German and some in English, for display or logging. The table is a single list of ErrorCode
 * entries, and each entry pairs a numeric ErrorByte with its ErrorDescription. Nothing in the
 * class looks entries up, so a caller has to search the list by ErrorByte itself. The codes run
 * from 0 to 255 in ascending order and no key repeats. They are sparse, though, so a search for an
 * unlisted value such as 2, 50 or 105 finds no entry.
 */
using System.Collections.Generic;
namespace ZVT
{
    /// <summary>
    /// Every instance builds its own copy of the table when it is constructed, because the list
    /// comes from a property initializer and not from a static field. Creating many instances
    /// therefore allocates the full list each time, and a change made to one instance's list does
    /// not show up in another.
    /// </summary>
    internal class ErrorCodeList
    {
        /// <summary>
        /// The property has only a getter, so the list reference cannot be swapped out, but the
        /// List itself can still be changed through Add, Remove or index assignment by any code
        /// holding the instance. Entry 0 is the no-error case and 255 is the general system-error
        /// text. Keys 137 and 237 carry the same description, so mapping a text back to a byte does
        /// not give a single answer. The keys are in ascending order, so a binary search on
        /// ErrorByte works only as long as new entries are inserted in their sorted place.
        /// </summary>
        public List<ErrorCode> ErrorMessages { get; } = new List<ErrorCode>
        {
            new ErrorCode{ ErrorByte = 0, ErrorDescription = "Es ist kein Fehler aufgetreten."},
            new ErrorCode{ ErrorByte = 1, ErrorDescription = "Fehler mit dem Netzwerk/ der Berechtigung."},
            new ErrorCode{ ErrorByte = 100, ErrorDescription = "Karte nicht lesbar. (LRC-/parity-error)"},
            new ErrorCode{ ErrorByte = 101, ErrorDescription = "Keine Kartendaten vorhanden. (weder Magnetstreifen-Daten noch Chip-Daten)"},
            new ErrorCode{ ErrorByte = 102, ErrorDescription = "processing-error (also for problems  card-reader mechanism)"},
            new ErrorCode{ ErrorByte = 103, ErrorDescription = "Funktion für EC- und Maestrokarte nicht erlaubt."},
            new ErrorCode{ ErrorByte = 104, ErrorDescription = "Funktion für Kredit- und Tankkarte nicht erlaubt."},
            new ErrorCode{ ErrorByte = 106, ErrorDescription = "turnover-file full"},
            new ErrorCode{ ErrorByte = 107, ErrorDescription = "function deactivated (PT not registered)"},
            new ErrorCode{ ErrorByte = 108, ErrorDescription = "Abbruch via Zeitablauf oder Abbruchtaste."},
            new ErrorCode{ ErrorByte = 110, ErrorDescription = "card in blocked-list (response to command 06 E4)"},
            new ErrorCode{ ErrorByte = 111, ErrorDescription = "wrong currency"},
            new ErrorCode{ ErrorByte = 113, ErrorDescription = "credit not sufficient (chip-card)"},
            new ErrorCode{ ErrorByte = 114, ErrorDescription = "chip error"},
            new ErrorCode{ ErrorByte = 115, ErrorDescription = "card-data incorrect (eg country-key check, checksum-error)"},
            new ErrorCode{ ErrorByte = 116, ErrorDescription = "DUKPT engine exhausted"},
            new ErrorCode{ ErrorByte = 117, ErrorDescription = "text not authentic"},
            new ErrorCode{ ErrorByte = 118, ErrorDescription = "PAN not in white list"},
            new ErrorCode{ ErrorByte = 119, ErrorDescription = "end-of-day batch not possible"},
            new ErrorCode{ ErrorByte = 120, ErrorDescription = "Karte ist abgelaufen."},
            new ErrorCode{ ErrorByte = 121, ErrorDescription = "Karte noch nicht gültig."},
            new ErrorCode{ ErrorByte = 122, ErrorDescription = "Karte unbekannt."},
            new ErrorCode{ ErrorByte = 123, ErrorDescription = "fallback to magnetic stripe for girocard not possible"},
            new ErrorCode{ ErrorByte = 124, ErrorDescription = "fallback to magnetic stripe not possible (used for non girocard cards)"},
            new ErrorCode{ ErrorByte = 125, ErrorDescription = "communication error (communication module does not answer or is not present)"},
            new ErrorCode{ ErrorByte = 126, ErrorDescription = "fallback to magnetic stripe not possible, debit advice possible (used only for giro-card)"},
            new ErrorCode{ ErrorByte = 131, ErrorDescription = "function not possible"},
            new ErrorCode{ ErrorByte = 133, ErrorDescription = "key missing"},
            new ErrorCode{ ErrorByte = 137, ErrorDescription = "PIN-pad defective"},
            new ErrorCode{ ErrorByte = 154, ErrorDescription = "ZVT protocol error e g parsing error, mandatory message element missing"},
            new ErrorCode{ ErrorByte = 155, ErrorDescription = "error from dial-up/communication fault"},
            new ErrorCode{ ErrorByte = 156, ErrorDescription = "please wait"},
            new ErrorCode{ ErrorByte = 160, ErrorDescription = "Empfänger nicht bereit."},
            new ErrorCode{ ErrorByte = 161, ErrorDescription = "remote station does not respond"},
            new ErrorCode{ ErrorByte = 163, ErrorDescription = "Keine Verbindung."},
            new ErrorCode{ ErrorByte = 164, ErrorDescription = "Einreichung der Geldkarte nicht möglich."},
            new ErrorCode{ ErrorByte = 165, ErrorDescription = "function not allowed due to PCI-DSS/P2PE rules"},
            new ErrorCode{ ErrorByte = 177, ErrorDescription = "memory full"},
            new ErrorCode{ ErrorByte = 178, ErrorDescription = "merchant-journal full"},
            new ErrorCode{ ErrorByte = 180, ErrorDescription = "already reversed"},
            new ErrorCode{ ErrorByte = 181, ErrorDescription = "reversal not possible"},
            new ErrorCode{ ErrorByte = 183, ErrorDescription = "pre-authorisation incorrect (amount too high) or amount wrong"},
            new ErrorCode{ ErrorByte = 184, ErrorDescription = "error pre-authorisation"},
            new ErrorCode{ ErrorByte = 191, ErrorDescription = "voltage supply to low (external power supply)"},
            new ErrorCode{ ErrorByte = 192, ErrorDescription = "card locking mechanism defective"},
            new ErrorCode{ ErrorByte = 193, ErrorDescription = "merchant-card locked"},
            new ErrorCode{ ErrorByte = 194, ErrorDescription = "diagnosis required"},
            new ErrorCode{ ErrorByte = 195, ErrorDescription = "maximum amount exceeded"},
            new ErrorCode{ ErrorByte = 196, ErrorDescription = "card-profile invalid new card-profiles must be loaded"},
            new ErrorCode{ ErrorByte = 197, ErrorDescription = "payment method not supported"},
            new ErrorCode{ ErrorByte = 198, ErrorDescription = "currency not applicable"},
            new ErrorCode{ ErrorByte = 200, ErrorDescription = "Betrag zu gering."},
            new ErrorCode{ ErrorByte = 201, ErrorDescription = "max transaction-amount too small"},
            new ErrorCode{ ErrorByte = 203, ErrorDescription = "function only allowed in EURO"},
            new ErrorCode{ ErrorByte = 204, ErrorDescription = "Drucker ist nicht bereit."},
            new ErrorCode{ ErrorByte = 205, ErrorDescription = "Cashback not possible"},
            new ErrorCode{ ErrorByte = 210, ErrorDescription = "function not permitted for service-cards/bank-customer-cards"},
            new ErrorCode{ ErrorByte = 220, ErrorDescription = "card inserted"},
            new ErrorCode{ ErrorByte = 221, ErrorDescription = "error during card-eject (for motor-insertion reader)"},
            new ErrorCode{ ErrorByte = 222, ErrorDescription = "error during card-insertion (for motor-insertion reader)"},
            new ErrorCode{ ErrorByte = 224, ErrorDescription = "remote-maintenance activated"},
            new ErrorCode{ ErrorByte = 226, ErrorDescription = "card-reader does not answer / card-reader defective"},
            new ErrorCode{ ErrorByte = 227, ErrorDescription = "shutter closed"},
            new ErrorCode{ ErrorByte = 228, ErrorDescription = "Terminal Aktivierung notwendig."},
            new ErrorCode{ ErrorByte = 231, ErrorDescription = "min one goods-group not found"},
            new ErrorCode{ ErrorByte = 232, ErrorDescription = "no goods-groups-table loaded"},
            new ErrorCode{ ErrorByte = 233, ErrorDescription = "restriction-code not permitted"},
            new ErrorCode{ ErrorByte = 234, ErrorDescription = "card-code not permitted (eg card not activated via Diagnosis)"},
            new ErrorCode{ ErrorByte = 235, ErrorDescription = "function not executable (PIN-algorithm unknown)"},
            new ErrorCode{ ErrorByte = 236, ErrorDescription = "PIN-processing not possible"},
            new ErrorCode{ ErrorByte = 237, ErrorDescription = "PIN-pad defective"},
            new ErrorCode{ ErrorByte = 240, ErrorDescription = "open end-of-day batch present"},
            new ErrorCode{ ErrorByte = 241, ErrorDescription = "ec-cash/Maestro offline error"},
            new ErrorCode{ ErrorByte = 245, ErrorDescription = "OPT-error"},
            new ErrorCode{ ErrorByte = 246, ErrorDescription = "OPT-data not available (= OPT personalisation required)"},
            new ErrorCode{ ErrorByte = 250, ErrorDescription = "error transmitting offline-transactions (clearing error)"},
            new ErrorCode{ ErrorByte = 251, ErrorDescription = "turnover data-set defective"},
            new ErrorCode{ ErrorByte = 252, ErrorDescription = "necessary device not present or defective"},
            new ErrorCode{ ErrorByte = 253, ErrorDescription = "baudrate not supported"},
            new ErrorCode{ ErrorByte = 254, ErrorDescription = "register unknown"},
            new ErrorCode{ ErrorByte = 255, ErrorDescription= "Systemfehler (= unbekannter Fehler)" }
        };
    }
}
