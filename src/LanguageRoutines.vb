''' <summary>
''' Builds, each time it is called, one block of text holding the program's Spanish phrase table.
''' The block starts with a "[Spanish]" section header, followed by one "English phrase = Spanish
''' phrase" entry per line. A single function does the work by appending to its own return value
''' statement by statement, so entries appear in the result in exactly the order written here. The
''' only outside value it reads is System_Name, which goes into two entries, so the text reflects
''' whatever that holds at the moment of the call. Nothing is stored or cached here; every call
''' rebuilds the whole block from scratch.
''' </summary>
Module LanguageRoutines

    ''' <summary>
    ''' The function's own name serves as the accumulator: each statement reads the text built so
    ''' far, appends one entry plus vbNewLine, and stores the longer text back. Because there is no
    ''' As clause, the declared return type is Object. Every assignment below is a string
    ''' concatenation, though, so the value returned is a String. Callers that need String members
    ''' must either convert it or rely on late binding.
    ''' </summary>
    Public Function Prepare_Language_Environment()

        ' This is a plain assignment rather than an append, so it sets the start of the text and
        ' must remain the first statement. If it were moved down, everything appended before it
        ' would be discarded and the header would no longer open the block. This is the only
        ' bracketed header in the result, so every entry that follows belongs to the [Spanish]
        ' section.
        Prepare_Language_Environment = "[Spanish]" & vbNewLine
        ' Each entry is the English phrase, then " = ", then the Spanish phrase, ended by
        ' vbNewLine so the next entry starts on its own line. Apart from whatever System_Name
        ' holds, no key or value in this table contains an equals sign, so the first "=" on each
        ' line separates the two halves.
        Prepare_Language_Environment = Prepare_Language_Environment & "Yes = Si" & vbNewLine
        ' Entries whose Spanish matches the English, such as this one and "Enter", are still
        ' written out. That keeps the phrase listed in the section like every other key.
        Prepare_Language_Environment = Prepare_Language_Environment & "No = No" & vbNewLine
        ' "Close = Cerrar" is written three times in this table, always with the same value.
        ' Whichever occurrence a reader of the text ends up using, the Spanish result is the same.
        Prepare_Language_Environment = Prepare_Language_Environment & "Close = Cerrar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Enter = Enter" & vbNewLine
        ' "Proceder" and "Cancelar" are also the exact words quoted in single quotes inside the
        ' long form instruction further down. Renaming these two buttons therefore means editing
        ' that sentence as well, or the instruction will name buttons that no longer exist.
        Prepare_Language_Environment = Prepare_Language_Environment & "Proceed = Proceder" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Cancel = Cancelar" & vbNewLine
        ' Both this "Accept" entry and the later "I Accept" entry give "Acepto". The two "don't
        ' accept" forms differ only in whether "Acepto" is capitalised.
        Prepare_Language_Environment = Prepare_Language_Environment & "Accept = Acepto" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Don't accept = No acepto" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup process = Copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup Source = Origen para la copia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup Target = Destino para la copia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backups to Keep = Copias a Guardar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "After Backup = Después de la copia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Running backup now = Ejecutando la copia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup will not run as the license is mising = La copia de seguridad no se ejecutara porque falta la licencia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Version = Versión" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Final background tasks = Tareas finales de fondo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "System analysis = Análisis del sistema" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Downloading system definitions = Descargando definiciones del sistema" & vbNewLine
        ' Short lower-case keys such as "is", "from", "to" and "days" are pieces of sentences
        ' rather than standalone labels. Each Spanish half keeps the same position in the
        ' sentence, so it can sit between the same surrounding words as its English key.
        Prepare_Language_Environment = Prepare_Language_Environment & "is = es" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Local disk Maintenance = Mantenimiento de discos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Defragmenting Drive = Desfragmentando disco" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Scheduling ChkDsk for Drive = Solicitando ChkDsk para el disco" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "No local admin rights = Sin derechos de administración" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Removing version = Eliminando versión" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Requesting media = Solicitando media" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Shutting down = Apagando" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Restarting = Reiniciando" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please complete all the required fields in this form and click 'Proceed' or 'Cancel' = Por favor, complete todos los campos requeridos en este formulario y seleccione 'Proceder' o 'Cancelar'" & vbNewLine
        ' The Spanish value ends with a space before vbNewLine. The returned text therefore
        ' carries that trailing space unless whatever reads it trims each value.
        Prepare_Language_Environment = Prepare_Language_Environment & "Running the FTP client = Ejecutando el cliente de FTP " & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Downloading required files = Descargando los archivos necesarios" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Verifying = Verificando" & vbNewLine
        ' This key differs from the later "License" key only in the case of its first letter. Both
        ' give "Licencia", so the result is the same whether or not a lookup distinguishes case.
        Prepare_Language_Environment = Prepare_Language_Environment & "license = Licencia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Licensed until = Subscrito hasta" & vbNewLine
        ' This half stops where a number belongs and pairs with the "days = días" entry just
        ' below. For a count of 5, the two Spanish pieces joined around the number with spaces
        ' read "Su licencia expirara en 5 días".
        Prepare_Language_Environment = Prepare_Language_Environment & "Your license will expire in = Su licencia expirara en" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "days = días" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Processing pending Windows Updates = Procesando actualizaciónes de Windows" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Searching for updates = Buscando actualizaciónes disponibles" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "List of applicable updates = Lista de actualizaciónes disponibles" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Creating collection of updates to download = Creando la colección de actualizaciónes para descargar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Downloading Windows updates from Microsoft = Descargando actualizaciónes desde Microsoft" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Installing updates = Instalando actualizaciónes" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Installation results = Resultados" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "in progress = en progreso" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Exiting the installation process = Abortando la instalación" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "You do not have enough rights to install = No tiene derechos suficientes para instalar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please log on with an administrator account = Por favor, utilice una cuenta de administrador" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "You do not have enough rights to uninstall = No tiene derechos suficientes para desinstalar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Can not find a recent Windows Updates detect process = No se pudo encontrar ningún proceso reciente de actualización" & vbNewLine
        ' Both halves end on a preposition ("on" / "en"), leaving room for the name of the place
        ' being measured to follow. The Spanish keeps that open ending so it can be completed in
        ' the same way.
        Prepare_Language_Environment = Prepare_Language_Environment & "Amount of free space on = Espacio disponible en" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "is not properly licensed = no esta correctamente licenciado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Your computer will not be protected until a new license is activated = Su computador no estará protegido hasta que active una nueva licencia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Error downloading media from central library = Errores durante la descarga desde la librería central" & vbNewLine
        ' Two spaces follow the "=" here, one more than usual, so the Spanish half starts with an
        ' extra space. A reader that splits at "=" and trims gets "La actualizacíon de"; one that
        ' does not trim keeps the leading space.
        Prepare_Language_Environment = Prepare_Language_Environment & "The upgrade of =  La actualizacíon de" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "from = desde" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "The required upgrade of = La actualización requerida de" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "can not be performed automatically. Please review it manually = no se puede ejecutar automáticamente. Por favor revíselo lo antes posible" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "requires Internet Explorer 6 or better. Please upgrade IE first = requiere al menos Internet Explorer 6. Por favor, actualice IE primero" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Can not find virus definitions folder = No se pudo encontrar la carpeta de definiciones de virus" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Can not find auto update executable = No se pudo encontrar el programa de actualización" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Auto-startup service is not running and can not be restarted = Servicio automático parado y no responde" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Errors found in log = Se encontraron errores en el log" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Log file not current = Archive log no reciente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Log file missing = No se encontró el log" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "can not be found. Nothing to send. = no se encontró. Nada que enviar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Can not calculate computer up time = No se pudo calcular el tiempo de funcionamiento" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Result = Resultado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "License has expired. Not licensed = Licencia expirada. No licenciado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Error in expiration date format. Not licensed = Error en el formato de fecha. No licenciado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "License file is too old. Not licensed = Archivo de licencia demasiado antiguo. No licenciado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "License file does not exist. Not licensed = Archivo de licencia no existe. No licenciado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "No Windows Upates found = No hay actualizaciónes de Windows" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Terminating user interface = Cerrando interfase de usuario" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Process = Proceso" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Full Backup = Copia de Seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "UnInstall = Desinstalar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Download Latest Version = Descargar Última Versión" & vbNewLine
        ' The key "Process Log" is written again further down with the value "Archivo de log"
        ' instead. Both entries end up in the returned text, so a change to this label has to be
        ' made in both places to keep them in step.
        Prepare_Language_Environment = Prepare_Language_Environment & "Process Log = Log del Proceso" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Remote Support = Soporte Remoto" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Your license is about to expire = Su licencia esta a punto de expirar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please contact technical support = Por favor póngase en contacto con el servicio técnico" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Identifier = Identificador" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Can not find daily backup = No se pudo encontrar la copia de seguridad diaria" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Not enough free space to keep two daily backups = No hay espacio libre suficiente para mantener dos copias diarias de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "requires an upgrade that can be performed automatically = necesita una actualización que puede ser ejecutada automáticamente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Do you want to proceed now? = ¿Desea proceder?" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Updating system from central server = Actualizando el sistema desde el servidor central" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Update Type = Tipo de actualización" & vbNewLine
        ' This entry and the later instruction that asks the user to type a word go together: the
        ' text tells the user that leaving the answer empty ends the installation. The Spanish
        ' keeps that same condition.
        Prepare_Language_Environment = Prepare_Language_Environment & "If you can not accept them, just leave this blank and the installation will abort = Si no puede aceptarlos, tan solo no escriba nada y la instalación abortara" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Minimizing user interface = Minimizando interfase de usuario" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Would you like to install all available Windows Updates now (This may take some time)? = ¿Desea instalar todas las actualizaciónes disponibles (el proceso tardará algunos minutos)?" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup = Copia de Seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "No reboot required = No se necesitará reiniciar el sistema" & vbNewLine
        ' The Spanish half ends with a space before vbNewLine, so that space stays at the end of
        ' the value unless the reader trims it. The phrase itself stops at "de", where a date
        ' follows.
        Prepare_Language_Environment = Prepare_Language_Environment & "is outdated. The current definitions are from = no esta actualizado. Las definiciones actuales son de " & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Configuring services = Configurando servicios" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Date = Fecha" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Session = Sesión" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Windows Profile = Perfil de Windows" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "IP Address = Dirección IP" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "OS = Sistema Operativo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Process Log = Archivo de log" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "System Version = Versión del sistema" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Restoring user interface = Restaurando interfase de usuario" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Ignoring line = Ignorando línea" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Subscriber Name = Nombre" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Email = Dirección de correo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Language = Idioma" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Request confirmation before any updates = Pedir confirmación antes de aplicar actualizaciónes" & vbNewLine
        ' Upper-case TRUE and FALSE have their own keys, separate from "Yes" and "No" near the
        ' top. They map to upper-case "SI" and "NO", so yes/no answers and true/false values can
        ' be shown with different capitalisation.
        Prepare_Language_Environment = Prepare_Language_Environment & "TRUE = SI" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "FALSE = NO" & vbNewLine
        ' The word the user is told to type is itself translated: the English asks for ACCEPT and
        ' the Spanish asks for ACEPTO. ACEPTO matches, apart from case, the value of the "Accept"
        ' entry near the top.
        Prepare_Language_Environment = Prepare_Language_Environment & "Please type ACCEPT to acknowledge that you have read and accept the terms, conditions and license agreement in = Por favor, escriba ACEPTO para mostrar que ha leído y acepta los términos, condiciones y licencia de uso en" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Close = Cerrar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Applications = Aplicaciones" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Request = Solicitar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Failed to retrieve required media file from server = Fallo en la recepción del archivo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "is inspecting your system = esta inspeccionando su sistema" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "has identified some potential problems in your system = ha identificado algunos problemas en su sistema" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please investigate or contact us = Por favor, investíguelos o pongase en contacto con nosotros" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "All controls and validations successfully completed = Todos los controles y validaciones fueron superados con éxito" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Errors and Warnings = Alarmas y Errores" & vbNewLine
        ' "Software Updates" is mapped to "Actualizaciones" and later to "Actualizaciones de
        ' Programas".
        Prepare_Language_Environment = Prepare_Language_Environment & "Receive = Recibiendo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Sending = Enviando" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Delete = Borrando" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Update Confirmations = Confirmaciones" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup Schedule = Planificación de Backups" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Creating scheduled tasks = Creando tareas planificadas" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Admin Group = Grupo Administrativo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Invalid Admin Group = Group Administrativo inválido" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Configuring = Configurando" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "System integrity check failed = Falló la verificación de integridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Nothing to do = Nada que hacer" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "requires an important update that can NOT be performed = necesita una actualización importante pero no se puede ejecutar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "should be removed = debería ser desinstalado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "An application = Una aplicación" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Could not create base folder = No se pudo crear la carpeta base" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please restart the computer and try again = Por favor, reinicie el computador y prube de nuevo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Restore Data = Restaurar Datos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "We are sorry you uninstalled = Sentimos que haya desinstalado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Remember to maintain your computer up to date and protected, and always take good backups = Recuerde mantener su computador actualizado y tener copias de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Are you sure yo want to uninstall = Esta seguro que quiere desinstalar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "will be uninstalled now = sera desinstalado ahora" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Accepting preferences from user = Aceptando prefencias del usuario" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Folder does not exist = Carpeta no existente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Low on memory = Falta memoria" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Low on disk = Falta disco" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Analyzing prerequisites = Analizando prerequisitos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Installed/Updated = Instalado/Actualizado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Removed = Desinstalado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "You should consider running a backup = Debería hacer una copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Last backup = Última copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "There is no backup on record = No se ha hecho ninguna copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "This upgrade may require your attention = Esta actualización require de su atención" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please answer all prompts as needed = Por favor, responda a las pantallas como se necesite" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "User application request = Solicitud de aplicación" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Computer shutdown initiated by = Reinicio lanzado por" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please save all work and close all the applications = Recuerde salvar todos sus documentos y cerrar todas las aplicaciones" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Errors and warnings detected in the most recent process = Errores y avisos detectados en el último proceso" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Install = Instalar" & vbNewLine
        ' "Uninstall" here and "UnInstall" near the top differ only in the case of one letter, and
        ' they give different Spanish words: "Eliminar" and "Desinstalar". If the lookup
        ' distinguishes case, the caller's exact capitalisation decides which word appears.
        Prepare_Language_Environment = Prepare_Language_Environment & "Uninstall = Eliminar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "ReInstall = Reinstalar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Phone = Telefono" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "License Agreement = Licencia de uso" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "License = Licencia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Contact Support = Soporte" & vbNewLine
        ' The only "Send" entry: the Send button of the support message form.
        Prepare_Language_Environment = Prepare_Language_Environment & "Send = Enviar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Type your message for tecnical support here = Escriba su mensaje para soporte tecnico aquí" & vbNewLine
        ' System_Name is read when this line runs, and its value goes into both halves, so it must
        ' be set before this function is called. If it held "Demo", the line would read "First
        ' Demo PC = Primer PC en Demo". A value containing "=" would add a second "=" to this
        ' line.
        Prepare_Language_Environment = Prepare_Language_Environment & "First " & System_Name & " PC = Primer PC en " & System_Name & vbNewLine
        ' This uses the same insertion as the line above, but places the name at the end of the
        ' Spanish half. With the same example value the line reads "Secondary Demo PC = PC
        ' secundario en Demo".
        Prepare_Language_Environment = Prepare_Language_Environment & "Secondary " & System_Name & " PC = PC secundario en " & System_Name & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Purchase license online = Comprar licencia online" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "My Account = Mi Cuenta" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup was not successful = Error durante la copia de seguridad" & vbNewLine
        ' The "New ... detected" labels for task, service and program, and the later "New startup
        ' task detected", are separate keys. The Spanish adjective changes with the noun's gender:
        ' "Nueva tarea", but "Nuevo servicio" and "Nuevo programa".
        Prepare_Language_Environment = Prepare_Language_Environment & "New task detected = Nueva tarea detectada" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "New service detected = Nuevo servicio detectado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "New program detected = Nuevo programa detectado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Your computer needs to be restarted. You should turn it off and back on as soon as possible = Su computador necesita ser reiniciado. Debería apagarlo y encenderlo lo antes posible" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Pending reboot = Reboot pendiente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Would you like to run a backup now = Querría hacer una copia de seguridad ahora" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Errors in the last internal backup process. Execute a backup as soon as possible = Errores en la última copia de seguridad interna. Ejecute otra copia lo antes posible" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Incomplete last internal backup process. Execute a backup as soon as possible = La última copia de seguridad interna no termino correctamente. Ejecute otra copia lo antes posible" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Could not find any internal backup log. Execute a backup as soon as possible = No se pudo encontrar ninguna copia de seguridad interna. Ejecute otra copia lo antes posible" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Daily Backup = Copia de Seguridad Diaria" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "A reboot could be required = Puede ser necesario reiniciar el computador" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Warning = Avisos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Initialization = Inicialización" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Software Updates = Actualizaciones" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Optimization = Optimización" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Computer Analysis = Análisis del Computador" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Final Tasks = Tareas Finales" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "is low = es muy bajo" & vbNewLine
        ' This value is built from two literals: the first ends with "= " and the second starts
        ' with " Mensaje". The stored line therefore has two spaces after the "=", reading
        ' "Message registered multiple times =  Mensaje registrado varias veces".
        Prepare_Language_Environment = Prepare_Language_Environment & "Message registered multiple times = " & " Mensaje registrado varias veces" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Data Folders Summary = Resumen de Carpetas de Datos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Unidentified problem = Problema sin identificar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Inproper definitions contents = Contenido de definiciones inapropiado" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "No protection software found = No se encontró ningún sistema de proteción" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Warning ignored for too long already = Alerta ignorada demasiadas veces" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Could not identify backup folder size = No se pudo identificar el tamaño de la copia seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup folder could not be found = No se encontró la carpeta de la copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup log could not be found = No se encontró el log de la copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Problems Found = Problemas Encontrados" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "History = Historia" & vbNewLine
        ' "from version" and "to version" are pieces that frame two version numbers. With 1.2 and
        ' 1.3 placed after them, the Spanish pieces read "de versión 1.2 a versión 1.3".
        Prepare_Language_Environment = Prepare_Language_Environment & "from version = de versión" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "to version = a versión" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Proceeding to install/upgrade now = Procediendo con la instalación/actualización" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Installed Version = Versión Instalada" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Email Alerts = Alertas por Correo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Incorrect license file. Not licensed = Archivo de licencia incorrecto" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Missing license file. Not licensed = Archivo de licencia inexistente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Dear Subscriber = Estimado Cliente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Best regards = Atentamente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Technical Support = Servicio Técnico" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Show/Hide = Mostrar/Ocultar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "I Accept = Acepto" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "I don't accept = No Acepto" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Updating definitions = Actualizando definiciones" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "New startup task detected = Nueva tarea de arranque" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Main Computer = Computador Principal" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Other Computers = Otros Computadores" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Your computer has not checked with our servers recently and might be missing important updates = Su computador no se ha conectado reciéntemente y podría necesitar actualizaciones importantes" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Please, make sure to use the desktop icon to run = Por favor, asegurese de usar el icono en su escritorio para ejecutar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Close = Cerrar" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Save any open documents before continuing as the following applications will be closed = Salve sus documentos antes de continuar porque las siguientes aplicaciones serán cerradas" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "The last CrashPlan backup is too old = La última copia de CrashPlan es muy antigua" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Could not find last backup process log = No se encontro la información de la última copia de seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reboot required depending on versions = Necesita reiniciar dependiendo de la versión" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Backups = Revisando Copias de Seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Removing Unneeded Packages = Eliminando Programas No Necesarios" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Network Configuration = Revisando Configuración de Red" & vbNewLine
        ' Two spaces follow the "=", so the Spanish half carries a leading space unless the reader
        ' trims it. The same spacing appears in the "Reviewing Services" entry below.
        Prepare_Language_Environment = Prepare_Language_Environment & "Software Inventory =  Inventario de Programas" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Computer Time = Revisando el Reloj" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Windows Firewall = Revisando el Firewall" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Other Miscellaneous Processes = Otros Parametros" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Windows Updates = Revisando Actualizaciones de Windows" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Services =  Revisando Servicios" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Operating System = Revisando el Sistema Operativo" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Security Audit = Auditando Seguridad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing Uptime = Revisando Tiempo de Actividad" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "StartUp Tasks = Tareas de Arranque Automatico" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Processing Analysis Requests = Procesando Solicitudes de Analisis" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Product Key Summary = Resumen de Claves de Instalación" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Hardware Inventory = Inventario de Hardware" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Enumerating Printers = Eumerando Impresoras" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Cleaning Up Startup Tasks = Limpiando Tareas de Arranque Automatico" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Cleaning Desktop Shortcuts = Limpiando Escritorio" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Software Updates = Actualizaciones de Programas" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Verifying Endpoint Protection = Verificando Programas de Protección" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing License Agreement = Revisando Terminos de la Licencia" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Reviewing IE AddOns = Revisando Opciones de IE" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Removing Files And Folders = Eliminando Carpetas y Archivos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Defragmenting Disk = Organizando el Disco" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Running Malware Removal Tools = Ejecutando Tareas de Limpieza" & vbNewLine
        ' "Target Drive", "Backing up" and "to" are short pieces, with "to" written in lower case
        ' like the other sentence pieces. The Spanish "a" takes the same place in the sentence as
        ' "to".
        Prepare_Language_Environment = Prepare_Language_Environment & "Target Drive = Disco de Destino" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backing up = Copiando" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "to = a" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "not working = no funciona" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "computer = computador" & vbNewLine
        ' An extra space after the "=" gives this Spanish value a leading space when it is not
        ' trimmed. The "Your computer needs a backup" entry below has the same spacing.
        Prepare_Language_Environment = Prepare_Language_Environment & "Email address to receive installation code =  Direccion de correo electronico para recibir el codigo de instalacion" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Installation code = Codigo de instalacion" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Housekeeping Files and Folders = Limpieza de carpetas y archivos" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Your computer needs a backup =  Su computador necesita una copia de seguridad" & vbNewLine
        ' The icon is quoted as "Full Backup" in the English and as "Copia de Seguridad" in the
        ' Spanish. That matches the value of the "Full Backup" entry near the top, so the two
        ' entries must be edited together to keep the quoted name and the label in step.
        Prepare_Language_Environment = Prepare_Language_Environment & "Please, make sure to use the 'Full Backup' icon on your desktop as soon as possible = Por favor, utilice el icono del escritorio 'Copia de Seguridad' lo antes posible" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "You could also just restart it at the end of the day and leave it on overnight so the backup runs automatically = Tambien podria reiniciar el computador al final del dia y dejarlo encendido durante la noche para que la copia se hiciera automaticamente" & vbNewLine
        Prepare_Language_Environment = Prepare_Language_Environment & "Backup Problems Found = Problemas con las copias de seguridad" & vbNewLine
        ' This last entry has no vbNewLine, so the returned text ends right after "Descargas" with
        ' no trailing line break. An entry added after it must first append vbNewLine to this
        ' line, or the two entries will end up sharing one line.
        Prepare_Language_Environment = Prepare_Language_Environment & "Downloads = Descargas"

    End Function

End Module
