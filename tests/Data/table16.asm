; TBLRD through a table in program memory.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        movlw   LOW table
        movwf   TBLPTRL, A
        movlw   HIGH table
        movwf   TBLPTRH, A
        tblrd*+
        movff   TABLAT, 0x20    ; 0x12
        tblrd*+
        movff   TABLAT, 0x21    ; 0x34
        tblrd+*
        movff   TABLAT, 0x22    ; 0x78
        tblrd*-
        movff   TABLAT, 0x23    ; 0x78
        tblrd*
        movff   TABLAT, 0x24    ; 0x56
        goto    $
table   db      0x12, 0x34, 0x56, 0x78
        end
