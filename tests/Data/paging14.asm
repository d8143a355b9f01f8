; GOTO and CALL into another page through PCLATH, and a RETLW table read with a computed jump.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        movlw   HIGH far
        movwf   PCLATH
        call    far             ; page 1: 0x20 = 0x55
        clrf    PCLATH
        movlw   2
        call    table           ; W = 0x33
        movwf   0x21
        movlw   HIGH farjump
        movwf   PCLATH
        goto    farjump
back
        goto    $
table
        addwf   PCL, f
        retlw   0x11
        retlw   0x22
        retlw   0x33

        org     0x800
far
        movlw   0x55
        movwf   0x20
        return
farjump
        movlw   0x77
        movwf   0x22            ; 0x22 = 0x77
        clrf    PCLATH
        goto    back
        end
