; MULWF and MULLW into PRODH:PRODL.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        movlw   0xC8            ; 200
        movwf   0x20, A
        movlw   0x96            ; 150
        mulwf   0x20, A         ; 30000 = 0x7530
        movff   PRODH, 0x21
        movff   PRODL, 0x22
        mullw   0x03            ; 150 * 3 = 450 = 0x01C2
        movff   PRODH, 0x23
        movff   PRODL, 0x24
        goto    $
        end
